Public Class IntelHexRecord
    Public Enum RecordType
        Data = 0
        EndOfFile = 1
        ExtendedSegmentAddress_20bit = 2
        StartSegmentAddress_20bit = 3
        ExtendedSegmentAddress_32bit = 4
        StartSegmentAddress_32bit = 5
    End Enum
    ' ===== End Enumerations ===== '

    ' ===== Private Variables ===== '
    Private _HexText As String
    Private _Length As Byte
    Private _Offset As UInt16
    Private _Type As RecordType
    Private _Content As Byte()
    Private _Checksum As Byte
    Private _Valid As Boolean
    ' ===== End Private Variables ===== '

    ' ===== Constructors ===== '
    Public Sub New(ByVal RecordHexText As String)
        _HexText = RecordHexText

        If _HexText IsNot Nothing AndAlso _HexText.Length > 0 AndAlso _HexText(0) = ":" Then
            ' Start stripping out the record information
            Try
                _Length = StripLength()
                _Offset = StripOffset()
                _Type = StripType()
                _Content = StripContent(_Checksum)

                _Valid = CheckRecord()
            Catch ex As Exception When TypeOf ex Is ArgumentOutOfRangeException OrElse TypeOf ex Is FormatException
                _Valid = False ' a line cut short of its length, or with a character that is no hex digit
            End Try
        Else
            _Valid = False
        End If
    End Sub
    ' ===== End Constructors ===== '

    ' ===== Public Accessor Properties ===== '
    Public ReadOnly Property Length() As Byte
        Get
            Return _Length
        End Get
    End Property
    Public ReadOnly Property Offset() As UInt16
        Get
            Return _Offset
        End Get
    End Property
    Public ReadOnly Property Content() As Byte()
        Get
            Return _Content
        End Get
    End Property
    Public ReadOnly Property Valid() As Boolean
        Get
            Return _Valid
        End Get
    End Property
    Public ReadOnly Property Type() As RecordType
        Get
            Return _Type
        End Get
    End Property
    Public ReadOnly Property Value16() As UInt16
        Get
            Dim result As UInt16
            result = _Content(0) * 256US + _Content(1)
            Return result
        End Get
    End Property
    ' ===== End Public Accessor Properties ===== '

    ' ===== Private Functions ===== '
    Private Function StripContent(ByRef checksum As Byte) As Byte()
        Dim result(_Length - 1) As Byte
        Dim i As Integer
        Dim pos As Integer = 0

        For i = 9 To 9 + _Length * 2 Step 2
            If (pos = _Length) Then
                checksum = Convert.ToByte(_HexText.Substring(i, 2), 16)
            Else
                result(pos) = Convert.ToByte(_HexText.Substring(i, 2), 16)
            End If
            pos += 1
        Next

        Return result
    End Function
    Private Function StripLength() As Byte
        Return Convert.ToByte(_HexText.Substring(1, 2), 16)
    End Function
    Private Function StripOffset() As UInt16
        Return Convert.ToUInt16(_HexText.Substring(3, 4), 16)
    End Function
    Private Function StripType() As RecordType
        Return Convert.ToInt16(_HexText.Substring(7, 2), 16)
    End Function
    Private Function CheckRecord() As Boolean
        Dim checksum As Integer = _Length + CByte(_Type)

        ' Calculate checksum
        checksum += Convert.ToInt16(_HexText.Substring(3, 2), 16)
        checksum += Convert.ToInt16(_HexText.Substring(5, 2), 16)

        For i As Integer = 0 To _Length - 1
            checksum += _Content(i)
        Next

        ' Regardless of what you do to the calculated bytes, the correct
        ' checksum value will force the modulo to zero.
        ' Add the correct checksum value to the calculated value
        ' and last byte (modulo 256) should be zero.
        If ((checksum + _Checksum) Mod 256 = 0) Then
            _Valid = True
        Else
            _Valid = False
        End If

        Return _Valid
    End Function
    ' ===== End Private Functions ===== '
End Class
