' Two enumerations: byte order choices and numeric value kinds.
Namespace N3DFile
    Public Enum BinaryType
        bin_big
        bin_little
    End Enum
    ''' <summary>
    ''' Explicit codes fix each kind's integer value.
    ''' </summary>
    Public Enum ValueType
        [char] = 0
        [short] = 1
        [int] = 2
        [float] = 3
        [double] = 4
    End Enum
End Namespace
