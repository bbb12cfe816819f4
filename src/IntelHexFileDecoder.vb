Imports System.IO

''' <summary>
''' Parses Intel HEX text into IntelHexRecord objects, one per line, from a path or a byte array via
''' LoadRecords. Parsing stops at the first invalid record, setting Valid and BadRecordLine, and the
''' records read before it stay in HexRecords.
''' </summary>
Public Class IntelHexFileDecoder
    Private mRecords As List(Of IntelHexRecord)
    Private mValid As Boolean
    Private mBadRecordLine As Integer

    Public Sub New()
        mRecords = New List(Of IntelHexRecord)(&H4000)
    End Sub

    Public Function LoadFile(ByVal filename As String) As Boolean
        Dim fs As StreamReader
        Dim FileFound As Boolean = False

        If mRecords IsNot Nothing Then mRecords.Clear()

        If (File.Exists(filename)) Then
            fs = New StreamReader(filename)
            FileFound = LoadRecords(fs)
        End If

        ' Returns False only when the file is missing; the records were cleared, but Valid and
        ' BadRecordLine keep their previous values.
        Return FileFound
    End Function


    Public Function LoadFile(ByVal byteArray() As Byte) As Boolean
        Dim fs As StreamReader
        Dim ByteStream As MemoryStream

        If mRecords IsNot Nothing Then mRecords.Clear()

        ByteStream = New MemoryStream(byteArray)
        fs = New StreamReader(ByteStream)

        Return LoadRecords(fs)
    End Function

    Public Function LoadRecords(ByVal fs As StreamReader) As Boolean
        Dim line As String
        Dim ihr As IntelHexRecord

        mValid = True
        mBadRecordLine = 0
        Try
            Do
                line = fs.ReadLine()
                ihr = New IntelHexRecord(line)
                If ihr.Valid Then
                    mRecords.Add(ihr)
                Else
                    ' The count of records accepted so far is the zero-based index of the bad
                    ' line, so a bad third line gives 2.
                    mBadRecordLine = mRecords.Count
                    mValid = False
                    Exit Do
                End If

                ' End of stream is tested after parsing, so an empty stream still passes
                ' ReadLine's Nothing to IntelHexRecord.
                If (fs.EndOfStream) Then Exit Do
            Loop
        Finally
            fs.Close()
        End Try

        ' Returns True even after a bad record, so callers must read Valid.
        Return True
    End Function

    Public ReadOnly Property Valid() As Boolean
        Get
            Return mValid
        End Get
    End Property
    Public ReadOnly Property BadRecordLine() As Integer
        Get
            Return mBadRecordLine
        End Get
    End Property
    Public ReadOnly Property HexRecords() As List(Of IntelHexRecord)
        Get
            Return mRecords
        End Get
    End Property


End Class
