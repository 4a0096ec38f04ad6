' Reads and writes a binary file at chosen offsets through one FileStream opened for reading and
' writing, with a BinaryReader and a BinaryWriter sharing it. Each accessor seeks to the shared
' position varSeekIndex before touching the stream, then moves it forward by what it read or
' wrote. Calls without an offset therefore continue where the previous call stopped. Overloads
' that take a Long offset set that position and hand over to the form without an offset. Overloads
' that take an Integer length repeat or widen a single access into an array. __fileopen must
' succeed before reads and writes do anything, and __fileclose releases all three objects.
Option Strict On
Option Explicit On
Option Compare Binary

#Region "System.IO"
Imports System.IO
#End Region

#Region "Class FILEIO"
Partial Public Class FILEIO

#Region "Variables"
    ''' <summary>
    ''' The reader and writer both wrap varFS and so share one stream position; every access seeks
    ''' explicitly rather than relying on where the other one left the stream.
    ''' </summary>
    Private varBR As BinaryReader
    Private varBW As BinaryWriter
    Private varFS As FileStream
    ''' <summary>
    ''' Set from the constructor argument, which is INTEL unless another value is passed, and
    ''' changed through __byteorder.
    ''' </summary>
    Private varByteOrder As BYTE_ORDER
    ''' <summary>
    ''' Holds the normalized full path; __fileclose keeps it, so calling __fileopen with no argument
    ''' reopens the same file.
    ''' </summary>
    Private varFilename As String = ""
    ''' <summary>
    ''' Taken from the stream length when __fileopen succeeds.
    ''' </summary>
    Private varFileLength As Long = 0
    Private varZeroFill As Boolean
    ''' <summary>
    ''' Byte offset for the next read or write. Every accessor seeks here first and moves it forward
    ''' afterwards, and the offset-taking overloads overwrite it before delegating.
    ''' </summary>
    Private varSeekIndex As Long = 0
    Private Const varBufferSize As Integer = 8192
#End Region

#Region "Constructors/Destructors"
    ''' <summary>
    ''' Starts with no stream open and zero-fill switched on.
    ''' </summary>
    Public Sub New(Optional ByVal BYTEORDER As BYTE_ORDER = BYTE_ORDER.INTEL)
        varZeroFill = True
        varByteOrder = BYTEORDER
        varBR = Nothing
        varBW = Nothing
        varFS = Nothing
    End Sub
#End Region

#Region "File"
    ''' <summary>
    ''' Returns True only when the file exists and was opened. An empty argument falls back to the
    ''' last opened name. A missing file returns False and leaves any file that is already open
    ''' untouched.
    ''' </summary>
    Public Function __fileopen(Optional ByVal Filename As String = "") As Boolean
        If Filename = "" Then Filename = varFilename
        If Filename = "" Then Return False
        ' Rebuilds the path from its absolute directory plus its file name, so a relative name is
        ' resolved against the current directory before the existence check.
        Filename = Path.GetDirectoryName(Path.GetFullPath(Filename)) & "\" & Path.GetFileName(Filename)
        ' Collapses the doubled separator left when the directory is a root: "C:\" & "\" & "a.bin"
        ' becomes "C:\a.bin". The first character is kept apart, so a share's leading "\\" stays.
        Filename = Filename.Substring(0, 1) & Filename.Substring(1).Replace("\\", "\")
        If (System.IO.File.Exists(Filename)) Then
            ' A file still open here, such as the last one reopened, is closed first.
            If Not varFS Is Nothing Then __fileclose()
            ' Opens for reading and writing with ReadWrite sharing, so other handles to the same
            ' file can coexist. A read-only or locked file makes the FileStream constructor throw
            ' instead of returning False.
            varFS = New FileStream(Filename, FileMode.Open, FileAccess.ReadWrite, FileShare.ReadWrite, varBufferSize)
            varBR = New BinaryReader(varFS)
            varBW = New BinaryWriter(varFS)

            varFilename = Filename
            varFileLength = varFS.Length

            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Expects an open file, because Close is called on the reader, writer and stream without a
    ''' null check.
    ''' </summary>
    Public Sub __fileclose()
        varBR.Close()
        varBW.Close()
        varFS.Close()

        ' With these fields cleared, the accessors find no reader or writer and skip their work.
        varFS = Nothing
        varBW = Nothing
        varBR = Nothing

    End Sub

    Public Function __filename() As String
        Return varFilename
    End Function

    Public Function __filelength() As Long
        Return varFileLength
    End Function
#End Region

#Region "Properties"
    Public Property __byteorder() As BYTE_ORDER
        Get
            Return varByteOrder
        End Get
        Set(ByVal value As BYTE_ORDER)
            varByteOrder = value
        End Set
    End Property

    Public Property __zerofill() As Boolean
        Get
            Return varZeroFill
        End Get
        Set(ByVal value As Boolean)
            varZeroFill = value
        End Set
    End Property
#End Region

#Region "Byte"
    ''' <summary>
    ''' Reads or writes one byte at varSeekIndex and advances it by one. With no file open, the
    ''' getter returns 0 (Nothing for Byte) and the setter does nothing.
    ''' </summary>
    Public Property __byte() As Byte
        Get
            If Not (varBR Is Nothing) Then
                varBR.BaseStream.Seek(varSeekIndex, SeekOrigin.Begin)
                varSeekIndex += 1
                Return varBR.ReadByte()
            End If
            Return Nothing
        End Get
        Set(ByVal value As Byte)
            If Not (varBW Is Nothing) Then
                varBW.BaseStream.Seek(varSeekIndex, SeekOrigin.Begin)
                varSeekIndex += 1
                varBW.Write(value)
            End If
        End Set
    End Property

    ''' <summary>
    ''' The Integer overload below means a length, so callers must pass a Long here. For example,
    ''' __byte(4L) reads the byte at offset 4, while __byte(4) returns a four-byte array.
    ''' </summary>
    Public Property __byte(ByVal SeekIndex As Long) As Byte
        Get
            varSeekIndex = SeekIndex
            Return __byte()
        End Get
        Set(ByVal value As Byte)
            varSeekIndex = SeekIndex
            __byte = value
        End Set
    End Property

    ''' <summary>
    ''' ReadBytes returns fewer bytes near the end of the file, and the position moves by the count
    ''' actually read. At offset 8 of a 10-byte file, asking for 4 returns 2 bytes and leaves
    ''' varSeekIndex at 10. A Length of 0 or less, or no open file, returns Nothing.
    ''' </summary>
    Public Property __byte(ByVal Length As Integer) As Byte()
        Get
            If Length > 0 Then
                If Not (varBR Is Nothing) Then
                    varBR.BaseStream.Seek(varSeekIndex, SeekOrigin.Begin)
                    Dim Result() As Byte = varBR.ReadBytes(Length)
                    If Not Result Is Nothing Then varSeekIndex += Result.Length
                    Return Result
                End If
                Return Nothing
            End If
            Return Nothing
        End Get
        Set(ByVal value As Byte())
            ' A Length below 1 writes the array as given. A positive Length resizes the array
            ' first, dropping its tail or padding it with zeros. A 3-byte value with Length 5
            ' writes 5 bytes ending in two zeros, and a Nothing value with Length 5 writes five
            ' zero bytes.
            If Length < 1 Then
                If Not (value Is Nothing) Then Length = value.Length
            Else
                ReDim Preserve value(Length - 1)
            End If
            If Not value Is Nothing Then
                If Not (varBW Is Nothing) Then
                    varBW.BaseStream.Seek(varSeekIndex, SeekOrigin.Begin)
                    varBW.Write(value, 0, value.Length)
                    varSeekIndex += value.Length
                End If
            End If
        End Set
    End Property
#End Region

#Region "Number"
    ''' <summary>
    ''' Sets the shared position, then reads or writes one value through __int16().
    ''' </summary>
    Public Property __int16(ByVal SeekIndex As Long) As Short
        Get
            varSeekIndex = SeekIndex
            Return __int16()
        End Get
        Set(ByVal value As Short)
            varSeekIndex = SeekIndex
            __int16() = value
        End Set
    End Property

    ''' <summary>
    ''' Calls __int16() Length times and stores the results in order, starting from wherever the
    ''' shared position stands. A Length of 0 or less returns Nothing.
    ''' </summary>
    Public Property __int16(ByVal Length As Integer) As Short()
        Get
            If Length > 0 Then
                Dim result(Length - 1) As Short
                For counter As Integer = 0 To Length - 1
                    result(counter) = __int16()
                Next
                Return result
            End If
            Return Nothing
        End Get
        Set(ByVal value As Short())
            ' A negative Length writes every element as given. Zero or more resizes the array to
            ' Length first, padding with zeros or dropping the tail, so Length 0 leaves an empty
            ' array and writes nothing.
            If Length < 0 Then
                If Not (value Is Nothing) Then Length = value.Length
            Else
                ReDim Preserve value(Length - 1)
            End If
            If Not (value Is Nothing) Then
                For counter As Integer = 0 To value.Length - 1
                    __int16() = value(counter)
                Next
            End If
        End Set
    End Property

    ''' <summary>
    ''' The setter passes value.Length as the count, so the whole array is written at SeekIndex
    ''' whatever the Length argument is.
    ''' </summary>
    Public Property __int16(ByVal SeekIndex As Long, ByVal Length As Integer) As Short()
        Get
            varSeekIndex = SeekIndex
            Return __int16(Length)
        End Get
        Set(ByVal value As Short())
            varSeekIndex = SeekIndex
            __int16(value.Length) = value
        End Set
    End Property

    Public Property __int32(ByVal SeekIndex As Long) As Integer
        Get
            varSeekIndex = SeekIndex
            Return __int32()
        End Get
        Set(ByVal value As Integer)
            varSeekIndex = SeekIndex
            __int32() = value
        End Set
    End Property

    ''' <summary>
    ''' Calls __int32() once per element. In the setter, a Length below 1 writes the array as given,
    ''' and a positive Length trims or zero-pads it first.
    ''' </summary>
    Public Property __int32(ByVal Length As Integer) As Integer()
        Get
            If Length > 0 Then
                Dim result(Length - 1) As Integer
                For counter As Integer = 0 To Length - 1
                    result(counter) = __int32()
                Next
                Return result
            End If
            Return Nothing
        End Get
        Set(ByVal value As Integer())
            If Length < 1 Then
                If Not (value Is Nothing) Then Length = value.Length
            Else
                ReDim Preserve value(Length - 1)
            End If
            If Not (value Is Nothing) Then
                For counter As Integer = 0 To value.Length - 1
                    __int32() = value(counter)
                Next
            End If
        End Set
    End Property

    ''' <summary>
    ''' The setter forwards the Length argument, so a positive Length trims or zero-pads the array
    ''' before it is written at SeekIndex.
    ''' </summary>
    Public Property __int32(ByVal SeekIndex As Long, ByVal Length As Integer) As Integer()
        Get
            varSeekIndex = SeekIndex
            Return __int32(Length)
        End Get
        Set(ByVal value As Integer())
            varSeekIndex = SeekIndex
            __int32(Length) = value
        End Set
    End Property

    Public Property __int64(ByVal SeekIndex As Long) As Long
        Get
            varSeekIndex = SeekIndex
            Return __int64()
        End Get
        Set(ByVal value As Long)
            varSeekIndex = SeekIndex
            __int64() = value
        End Set
    End Property

    ''' <summary>
    ''' Reads or writes Length values through __int64(), one after another from the shared position;
    ''' the setter resizes the array by the same rules as the Integer array overload.
    ''' </summary>
    Public Property __int64(ByVal Length As Integer) As Long()
        Get
            If Length > 0 Then
                Dim result(Length - 1) As Long
                For counter As Integer = 0 To Length - 1
                    result(counter) = __int64()
                Next
                Return result
            End If
            Return Nothing
        End Get
        Set(ByVal value As Long())
            If Length < 1 Then
                If Not (value Is Nothing) Then Length = value.Length
            Else
                ReDim Preserve value(Length - 1)
            End If
            If Not (value Is Nothing) Then
                For counter As Integer = 0 To value.Length - 1
                    __int64() = value(counter)
                Next
            End If
        End Set
    End Property

    ''' <summary>
    ''' Sets the position, then forwards the Length argument, which can trim or zero-pad the array
    ''' that is written.
    ''' </summary>
    Public Property __int64(ByVal SeekIndex As Long, ByVal Length As Integer) As Long()
        Get
            varSeekIndex = SeekIndex
            Return __int64(Length)
        End Get
        Set(ByVal value As Long())
            varSeekIndex = SeekIndex
            __int64(Length) = value
        End Set
    End Property
#End Region

#Region "Data"
    ''' <summary>
    ''' Sets the shared position, then delegates to __str with the same termination flag and Length,
    ''' which default to True and 1024.
    ''' </summary>
    Public Property __str(ByVal SeekIndex As Long, _
                                Optional ByVal NullTerminate As Boolean = True, _
                                Optional ByVal Length As Integer = 1024 _
                                    ) As String
        Get
            varSeekIndex = SeekIndex
            Return __str(NullTerminate, Length)
        End Get
        Set(ByVal value As String)
            varSeekIndex = SeekIndex
            __str(NullTerminate, Length) = value
        End Set
    End Property

#End Region
End Class
#End Region
