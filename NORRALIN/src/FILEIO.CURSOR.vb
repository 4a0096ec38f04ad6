Imports System.IO

''' <summary>
''' The members that read and write at the cursor. Each one seeks to the cursor, handles its bytes
''' in the byte order set by __byteorder and moves the cursor on by the number of bytes it handled.
''' </summary>
Partial Public Class FILEIO

#Region "Cursor"
    ''' <summary>
    ''' Reads Count bytes at the cursor in file order. A read past the end of the file is filled up
    ''' with zeros, so a number there reads as 0. With no file open every byte is 0.
    ''' </summary>
    Private Function __read(ByVal Count As Integer) As Byte()
        Dim Result(Count - 1) As Byte
        If Not (varBR Is Nothing) Then
            varBR.BaseStream.Seek(varSeekIndex, SeekOrigin.Begin)
            Dim Data() As Byte = varBR.ReadBytes(Count)
            Array.Copy(Data, Result, Data.Length)
        End If
        varSeekIndex += Count
        Return Result
    End Function

    ''' <summary>
    ''' Turns bytes between file order and the machine's order, which BitConverter uses. MOTOROLA
    ''' files keep the most significant byte first, INTEL files the least significant.
    ''' </summary>
    Private Function __order(ByVal Data() As Byte) As Byte()
        If (varByteOrder = BYTE_ORDER.MOTOROLA) = BitConverter.IsLittleEndian Then Array.Reverse(Data)
        Return Data
    End Function
#End Region

#Region "Number"
    Public Property __int16() As Short
        Get
            Return BitConverter.ToInt16(__order(__read(2)), 0)
        End Get
        Set(ByVal value As Short)
            __byte(2) = __order(BitConverter.GetBytes(value))
        End Set
    End Property

    Public Property __int32() As Integer
        Get
            Return BitConverter.ToInt32(__order(__read(4)), 0)
        End Get
        Set(ByVal value As Integer)
            __byte(4) = __order(BitConverter.GetBytes(value))
        End Set
    End Property

    Public Property __int64() As Long
        Get
            Return BitConverter.ToInt64(__order(__read(8)), 0)
        End Get
        Set(ByVal value As Long)
            __byte(8) = __order(BitConverter.GetBytes(value))
        End Set
    End Property
#End Region

#Region "Data"
    ''' <summary>
    ''' A field of Length bytes, one character a byte, so a four-character code or a 32-byte name
    ''' written back gives the same bytes. NullTerminate ends the text read at the first zero byte.
    ''' A shorter text is written padded to Length with zeros, or with spaces when __zerofill is
    ''' False; a longer one is cut.
    ''' </summary>
    Public Property __str(ByVal NullTerminate As Boolean, ByVal Length As Integer) As String
        Get
            Dim Data() As Byte = __read(Length)
            Dim Result As New System.Text.StringBuilder(Length)
            For Each B As Byte In Data
                If NullTerminate AndAlso B = 0 Then Exit For
                Result.Append(ChrW(B))
            Next
            Return Result.ToString
        End Get
        Set(ByVal value As String)
            Dim Data(Length - 1) As Byte
            If value Is Nothing Then value = ""
            For Index As Integer = 0 To Length - 1
                If Index < value.Length Then
                    Data(Index) = CByte(AscW(value(Index)) And &HFF)
                ElseIf Not varZeroFill Then
                    Data(Index) = 32
                End If
            Next
            __byte(Length) = Data
        End Set
    End Property
#End Region

End Class
