' Reads numbers and raw bytes from a file in a chosen byte order. FileManager.OpenBinaryFile
' creates an N3DFileBinaryReader. Each of its typed getters consumes a fixed number of bytes and
' adds that count to ByteIndex, so calls must follow the file's layout in sequence. Disposing the
' reader closes the file.
Namespace N3DFile

    Public NotInheritable Class FileManager
        Inherits N3DDispose

        Public Shared Function OpenBinaryFile(ByVal strFileName As String, ByVal FileBinaryType As BinaryType) As N3DFileBinaryReader
            Return New N3DFileBinaryReader(strFileName, FileBinaryType)
        End Function

    End Class

    Public NotInheritable Class N3DFileBinaryReader
        Inherits N3DDispose


        ''' <summary>
        ''' MyFile only supplies the open stream. Every read goes through m_FileReader on its
        ''' BaseStream, so the StreamReader's own text reading is not used here.
        ''' </summary>
        Dim MyFile As System.IO.StreamReader
        Dim m_FileReader As System.IO.BinaryReader
        Dim m_strFileName As String
        Dim m_ByteFile As Integer
        Dim m_FileBinaryType As BinaryType
        ''' <summary>
        ''' Starts at 0, and each read method adds the byte count it requests, so it tracks how far
        ''' the caller has walked the file.
        ''' </summary>
        Dim m_ByteIndex As Integer
        ''' <summary>
        ''' Scratch arrays for the reversed byte order. Each read assigns the array that ReadBytes
        ''' returns, so the declared sizes matter only until the first read.
        ''' </summary>
        Dim ar2BinLE(1) As Byte
        Dim ar4BinLE(3) As Byte
        Dim ar8BinLE(7) As Byte

        Private Sub New()
        End Sub

        ''' <summary>
        ''' The BinaryReader wraps the StreamReader's stream, so both objects share one open file.
        ''' </summary>
        Friend Sub New(ByVal strFileName As String, ByVal FileBinaryType As BinaryType)
            m_strFileName = strFileName
            m_ByteFile = FileLen(strFileName) + 1
            m_ByteIndex = 0
            m_FileBinaryType = FileBinaryType
            MyFile = New System.IO.StreamReader(m_strFileName)
            m_FileReader = New IO.BinaryReader(MyFile.BaseStream)
        End Sub


        ''' <summary>
        ''' Closes the reader before the StreamReader that owns the stream. The references are
        ''' cleared even when not disposing, and the base class is always called.
        ''' </summary>
        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            If Not Me.m_Disposed Then
                If disposing Then

                    If Not m_FileReader Is Nothing Then m_FileReader.Close()
                    If Not MyFile Is Nothing Then
                        MyFile.Close()
                        MyFile.Dispose()
                    End If
                End If
                m_FileReader = Nothing
                MyFile = Nothing
            End If
            MyBase.Dispose(disposing)
            Me.m_Disposed = True
        End Sub

        ''' <summary>
        ''' Gives the size of the whole file, not the bytes that remain. Returns 0 once the reader
        ''' is disposed.
        ''' </summary>
        Public ReadOnly Property Length() As Integer
            Get
                If Not m_FileReader Is Nothing Then
                    Return m_FileReader.BaseStream.Length
                End If
                Return 0
            End Get
        End Property


        Public ReadOnly Property ByteIndex() As Integer
            Get
                Return m_ByteIndex
            End Get
        End Property


        ''' <summary>
        ''' Little-endian files are converted straight from the two bytes read. For any other
        ''' BinaryType the bytes are reversed first: file bytes &amp;H01 &amp;H02 become &amp;H02
        ''' &amp;H01, which BitConverter on a little-endian machine reads as 258.
        ''' </summary>
        Public Function getBinaryShort() As Short


            If m_FileBinaryType = BinaryType.Bin_Little Then
                getBinaryShort = System.BitConverter.ToInt16(m_FileReader.ReadBytes(2), 0)
            Else
                ar2BinLE = Me.m_FileReader.ReadBytes(2)
                Array.Reverse(ar2BinLE)
                getBinaryShort = System.BitConverter.ToInt16(ar2BinLE, 0)

            End If
            m_ByteIndex += 2


        End Function
        ''' <summary>
        ''' BinaryReader.ReadDouble already reads little-endian, so only the other order needs the
        ''' reverse-and-convert step.
        ''' </summary>
        Public Function getBinaryDouble() As Double


            If m_FileBinaryType = BinaryType.Bin_Little Then
                getBinaryDouble = m_FileReader.ReadDouble
            Else
                ar8BinLE = Me.m_FileReader.ReadBytes(8)
                Array.Reverse(ar8BinLE)
                getBinaryDouble = System.BitConverter.ToDouble(ar8BinLE, 0)

            End If
            m_ByteIndex += 8

        End Function

        Public Function getBinarySingle() As Single

            If m_FileBinaryType = BinaryType.Bin_Little Then
                getBinarySingle = m_FileReader.ReadSingle
            Else
                ar4BinLE = Me.m_FileReader.ReadBytes(4)
                Array.Reverse(ar4BinLE)
                getBinarySingle = System.BitConverter.ToSingle(ar4BinLE, 0)
            End If
            m_ByteIndex += 4

        End Function

        Public Function getBinaryInteger() As Integer

            If m_FileBinaryType = BinaryType.Bin_Little Then
                getBinaryInteger = m_FileReader.ReadInt32
            Else
                ar4BinLE = Me.m_FileReader.ReadBytes(4)
                Array.Reverse(ar4BinLE)
                getBinaryInteger = System.BitConverter.ToInt32(ar4BinLE, 0)
            End If
            m_ByteIndex += 4

        End Function
        Public Function getBinaryChar() As Byte

            getBinaryChar = m_FileReader.ReadByte
            m_ByteIndex += 1
        End Function

        ''' <summary>
        ''' Skips one value of the given kind without converting it; int and float share the 4-byte
        ''' width. A kind not listed leaves both the stream and ByteIndex unchanged.
        ''' </summary>
        Public Sub getBinaryReadNext(ByVal v_ValueType As ValueType)
            Select Case v_ValueType
                Case ValueType.[char]
                    m_FileReader.ReadBytes(1)
                    m_ByteIndex += 1
                Case ValueType.[short]
                    m_FileReader.ReadBytes(2)
                    m_ByteIndex += 2
                Case ValueType.int, ValueType.float
                    m_FileReader.ReadBytes(4)
                    m_ByteIndex += 4
                Case ValueType.[double]
                    m_FileReader.ReadBytes(8)
                    m_ByteIndex += 8
            End Select

        End Sub


        ''' <summary>
        ''' ByteIndex grows by the requested count before reading, so near the end of the file it
        ''' can run ahead of the bytes actually returned.
        ''' </summary>
        Public Function ReadBytes(ByVal NumBytes As Integer) As Byte()
            m_ByteIndex += NumBytes
            Return m_FileReader.ReadBytes(NumBytes)
        End Function

    End Class


End Namespace
