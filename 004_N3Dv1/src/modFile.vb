''' <summary>
''' Shared text-file helpers built on VB file numbers. LoadFile opens file number 1 for input, and
''' GetRowFile, GetLine and EofFile read it, while Tag_Open and Tag_Close write indented tags to the
''' same number; CloseFile closes every open file. ExportNumber, ExportBoolean and ExportString turn
''' values into space-free tokens, which GetImportValue and GetImportString read back.
''' Get_AbsolutePath and Get_RelativePath convert between full paths and paths relative to a folder,
''' and Get_PathShortFormat shortens a path for display. g_Indent, g_WFFileType and g_ByteNum are
''' module-wide state shared by these routines.
''' </summary>
Module modFile

#Region "Members"
    ''' <summary>
    ''' Chooses how GetLine splits lines. Normal uses LineInput; OnlyReturn reads one character at a
    ''' time and ends a line at either CR or LF.
    ''' </summary>
    Enum impFileType
        Normal
        OnlyReturn
    End Enum


    ''' <summary>
    ''' Tab depth for Tag_Open and Tag_Close; a matched pair returns it to its starting value.
    ''' </summary>
    Public g_Indent As Integer
    Public g_WFFileType As impFileType
    ''' <summary>
    ''' Running count of the characters GetLine consumes; nothing in this module resets it.
    ''' </summary>
    Public g_ByteNum As Integer
#End Region


#Region "File - Generic"

    ''' <summary>
    ''' Every reader here uses the fixed file number 1, so only one input file can be read at a
    ''' time.
    ''' </summary>
    Public Sub LoadFile(ByVal strFileName As String)

        FileOpen(1, strFileName, OpenMode.Input)

    End Sub

    ''' <summary>
    ''' End of file is tested before reading. True means nothing was read and strRow keeps its old
    ''' value, so callers loop with Do While Not GetRowFile(row).
    ''' </summary>
    Public Function GetRowFile(ByRef strRow As String) As Boolean

        Dim bolEOF As Boolean
        bolEOF = EOF(1)

        If Not bolEOF Then
            strRow = LineInput(1)
            strRow = Trim(strRow)
            ' Removes tabs anywhere in the line, not only the indentation that Tag_Open writes.
            strRow = Replace(strRow, vbTab, "")
        End If
        Return bolEOF

    End Function

    Public Function EofFile() As Boolean

        Dim bolEOF As Boolean
        bolEOF = EOF(1)

        Return bolEOF

    End Function

    Public Sub CloseFile()


        ' Called without arguments, FileClose closes all files opened with FileOpen, including
        ' file number 2 read by GetChar.
        FileClose()

    End Sub
#End Region


#Region "Export"

    ''' <summary>
    ''' Str always uses a period, drops the leading zero and pads positive numbers with a space, so
    ''' the text is tidied here. Example: 3.14159265 gives " 3.14159265", which is trimmed and then
    ''' cut to six decimals as 3.141592, without rounding; 0.5 gives ".5", which becomes 0.5.
    ''' </summary>
    Public Function ExportNumber(ByVal Number) As String

        Dim StrExport As String
        Dim Pos As Integer

        StrExport = Trim(Replace(Str(Number), ",", "."))

        If InStr(1, StrExport, "E") = 0 Then 'Only when the number is not in scientific format


            Pos = InStr(1, StrExport, ".")
            If Pos > 0 Then StrExport = Left(StrExport, Pos) & Mid(StrExport, Pos + 1, 6)
        End If

        If Left(StrExport, 1) = "." Then StrExport = "0" & StrExport

        ' Str writes -0.25 as "-.25", so the zero goes in after the sign.
        If Left(StrExport, 1) = "-" Then

            If Mid(StrExport, 2, 1) = "." Then
                StrExport = "-0" & Mid(StrExport, 2, Len(StrExport))
            End If
        End If

        ExportNumber = StrExport

    End Function

    Public Function ExportBoolean(ByVal Value As Boolean) As String


        ' IIf yields -1 or 0, VB's values of True and False. The N3DNumericBoolean branch of
        ' GetImportValue accepts these as numeric text.
        ExportBoolean = IIf(Value, -1, 0)

    End Function

    ''' <summary>
    ''' Makes one space-free token, so GetImportValue, which splits on spaces, reads it back whole;
    ''' GetImportString undoes the three replacements. Example: " a b " becomes "a%20b".
    ''' </summary>
    Public Function ExportString(ByVal Value As String) As String

        Dim StrExport As String


        StrExport = Replace(Trim(Value), " ", "%20")
        StrExport = Replace(StrExport, vbCrLf, "%CRLF%")
        StrExport = Replace(StrExport, Chr(9), "%TAB%")

        ExportString = StrExport

    End Function


#End Region

    Public Enum N3DImportValue
        N3DString
        N3DNumericLong
        N3DNumericSingle
        N3DGradient
        N3DNumericBoolean
        N3DHeader
    End Enum


    ''' <summary>
    ''' Takes the first space-delimited token off strValue, which is ByRef and shrinks with each
    ''' call, so repeated calls walk a line field by field. Example: "12 abc" read as N3DNumericLong
    ''' returns 12 and leaves "abc". A leading space yields an empty token, which is replaced by the
    ''' type's default.
    ''' </summary>
    Public Function GetImportValue(ByRef strValue As String, ByVal ImportType As N3DImportValue) As Object


        Dim Pos As Integer
        Dim StrImpValue As String

        'Control in case the value is null
        Pos = InStr(1, strValue, " ")

        If Pos = 0 Then
            StrImpValue = Mid(strValue, 1, Len(strValue))
            strValue = ""
        Else
            StrImpValue = Trim(Mid(strValue, 1, Pos))
            strValue = Mid(strValue, Pos + 1, Len(strValue) - Pos)
        End If

        If Trim(StrImpValue) = "" Then

            Select Case ImportType

                Case N3DImportValue.N3DString
                    StrImpValue = ""
                Case N3DImportValue.N3DNumericLong, N3DImportValue.N3DNumericSingle, N3DImportValue.N3DNumericBoolean
                    StrImpValue = "0"
                Case N3DImportValue.N3DGradient
                    StrImpValue = "0-0;0-16777215"

            End Select
        Else

            Select Case ImportType

                Case N3DImportValue.N3DNumericLong
                    ' Only N3DNumericLong is checked here. N3DNumericSingle relies on Val, which
                    ' reads the leading numeric part, so "2.5x" gives 2.5 and "abc" gives 0.
                    If Not (IsNumeric(StrImpValue)) Then StrImpValue = "0"

                Case N3DImportValue.N3DNumericBoolean
                    ' Numeric text such as "1" passes through unchanged. Only the exact word
                    ' "True" maps to "-1"; any other word maps to "0", and the result is still
                    ' returned as a string.
                    If Not (IsNumeric(StrImpValue)) Then
                        If StrImpValue = "True" Then
                            StrImpValue = "-1"
                        Else
                            StrImpValue = "0"
                        End If
                    End If

            End Select

        End If

        Select Case ImportType
            Case N3DImportValue.N3DNumericLong, N3DImportValue.N3DNumericSingle
                ' Val always parses with a period, matching what ExportNumber writes, and returns
                ' a Double for both numeric types.
                Return Val(StrImpValue)

            Case Else
                Return StrImpValue
        End Select

    End Function

#Region "TAG XML"


    ''' <summary>
    ''' True while the line is not the closing tag and the file still has data. As a loop condition
    ''' it also stops at end of file if the tag never appears; the match is exact and
    ''' case-sensitive.
    ''' </summary>
    Public Function Tag_CheckClose(ByVal strChunk As String, ByVal strString As String) As Boolean
        Tag_CheckClose = strString <> "</" & strChunk & ">" And Not EofFile()
    End Function

    Public Function Tag_CheckOpen(ByVal strChunk As String, ByVal strString As String) As Boolean
        Tag_CheckOpen = strString <> "<" & strChunk & ">" And Not EofFile()
    End Function

    ''' <summary>
    ''' Writes at the current depth, then deepens. Tag_Close lowers the depth first, so a closing
    ''' tag lines up with its opening: Open "A" at depth 0 writes "&lt;A&gt;", Open "B" writes a tab
    ''' and "&lt;B&gt;", and Close "B" writes a tab and "&lt;/B&gt;".
    ''' </summary>
    Public Sub Tag_Open(ByVal strChunk As String)
        PrintLine(1, New String(vbTab, g_Indent) & "<" & strChunk & ">")
        g_Indent += 1
    End Sub

    Public Sub Tag_Close(ByVal strChunk As String)
        g_Indent -= 1
        PrintLine(1, New String(vbTab, g_Indent) & "</" & strChunk & ">")
    End Sub

#End Region

#Region "Import"

    Public Function GetImportString(ByVal strValue As String) As String


        GetImportString = Replace(strValue, "%20", " ")
        GetImportString = Replace(GetImportString, "%CRLF%", vbCrLf)
        GetImportString = Replace(GetImportString, "%TAB%", Chr(9))


    End Function
#End Region


#Region "Wavefront"

    ''' <summary>
    ''' File number 2 must be open in Binary mode, where FileGet's position is a 1-based byte
    ''' offset. Index is advanced so that successive calls walk the file byte by byte.
    ''' </summary>
    Private Function GetChar(ByRef Index As Integer) As Byte

        Dim bytLetter As Byte

        'File is Binary mode

        FileGet(2, bytLetter, Index)
        Index += 1
        Return bytLetter

    End Function


#Region "Check Null values"

    ''' <summary>
    ''' Treats exactly zero as missing: (0, 1) returns 1, while (0.5, 1) returns 0.5.
    ''' </summary>
    Public Function IsNumericNull(ByVal Value As Single, ByVal [Default] As Single) As Single
        If Value = 0.0F Then
            Return [Default]
        Else
            Return Value
        End If


    End Function


#End Region

#Region "RelativePath"
    ''' <summary>
    ''' Resolves strRelativeFile against the folder strFatherPath. Each leading ".." drops one
    ''' folder of the father, never its root, and the result uses the system's separator. Example:
    ''' "..\c\m.obj" against "C:\a\b\" gives "C:\a\c\m.obj", and "../c/m.obj" against "/a/b" gives
    ''' "/a/c/m.obj".
    ''' </summary>
    Public Function Get_AbsolutePath(ByVal strRelativeFile As String, ByVal strFatherPath As String) As String

        Dim I As Integer
        Dim CountIndex As Integer
        Dim arrPartsFile() As String
        Dim arrPartsFather() As String
        Dim NetWorkFile As Boolean
        Dim strPathAbsoluteFile As String = ""


        Try

            If strRelativeFile = "" Then
                Return ""
            End If

            'If the file is absolutePath
            If Mid(strRelativeFile, 2, 1) = ":" OrElse strRelativeFile.StartsWith("/") Then
                Return strRelativeFile
            End If

            'If the file is NetWorkPath
            If Check_NetworkPath(strRelativeFile) Then
                Return strRelativeFile
            End If



            'Split the RelativeFile in path
            ReDim arrPartsFile(0)

            ' Splits on backslash, and tries "/" only when there is no backslash. Example:
            ' "..\c\m.obj" gives "..", "c", "m.obj".
            arrPartsFile = Split(strRelativeFile, "\")

            If arrPartsFile.Length - 1 = 0 Then
                arrPartsFile = Split(strRelativeFile, "/")
            End If


            NetWorkFile = False

            'Check if the FatherPath is NetworkFatherPath
            If Check_NetworkPath(strFatherPath) Then
                ' The two leading slashes are stripped so the split makes no empty parts. "\\" is
                ' restored on the first part below, also for a father that began with "//".
                strFatherPath = Mid(strFatherPath, 3)
                NetWorkFile = True
            End If

            'Split the FatherPath in path
            ReDim arrPartsFather(0)

            ' A father with no separator at all, such as "C:", leaves a single part and is
            ' rejected with FileNotFoundException.
            arrPartsFather = Split(strFatherPath, "\")

            If arrPartsFather.Length - 1 = 0 Then
                arrPartsFather = Split(strFatherPath, "/")

            End If

            'At least split one folder
            If arrPartsFather.Length - 1 = 0 Then Throw New IO.FileNotFoundException


            ' A trailing separator leaves an empty last part, which is dropped: "C:\a\b\" becomes
            ' "C:", "a", "b".
            If arrPartsFather(arrPartsFather.Length - 1) = "" Then
                ReDim Preserve arrPartsFather(arrPartsFather.Length - 1 - 1)
            End If


            'Match the ".." in the strRelativeFile
            'NOTE : The result is formed:
            ' - Relative to index the absolute path to this point is the father path
            ' - the Father index must be back up

            If NetWorkFile Then
                arrPartsFather(0) = "\\" + arrPartsFather(0)
            End If


            CountIndex = 0

            ' Only leading ".." parts are resolved. The first other part sets CountIndex, where
            ' copying of the file's parts begins. With "..\c\m.obj" against "C:\a\b\", the father
            ' shrinks to "C:", "a" and CountIndex is 1.
            For I = 0 To arrPartsFile.Length - 1

                If arrPartsFile(I) = ".." Then

                    If arrPartsFather.Length - 1 > 0 Then ReDim Preserve arrPartsFather(arrPartsFather.Length - 1 - 1)
                Else
                    CountIndex = I
                    Exit For
                End If
            Next I


            'Compose the FurterPath 
            ' A father rooted at "/" keeps its root; parts are joined with the system's separator.
            If strFatherPath.StartsWith("/") Then strPathAbsoluteFile = "/"
            For I = 0 To arrPartsFather.Length - 1
                If arrPartsFather(I) <> "" Then strPathAbsoluteFile = strPathAbsoluteFile + arrPartsFather(I) + IO.Path.DirectorySeparatorChar
            Next I

            ' Every part but the last gets a trailing separator. The last part, the file name, is
            ' appended below without one.
            For I = CountIndex To arrPartsFile.Length - 1 - 1
                If arrPartsFile(I) <> "" Then strPathAbsoluteFile = strPathAbsoluteFile + arrPartsFile(I) + IO.Path.DirectorySeparatorChar
            Next I

            strPathAbsoluteFile = strPathAbsoluteFile + arrPartsFile(arrPartsFile.Length - 1)

            Return strPathAbsoluteFile

        Catch oEx As System.Exception
            Throw oEx
        End Try


    End Function
    ''' <summary>
    ''' Builds strFile's path relative to the folder strFatherPath, always with "/". Example:
    ''' "C:\a\c\m.obj" against "C:\a\b\" shares "C:" and "a", needs one "..", and gives
    ''' "../c/m.obj". With no common first part, such as a different drive, the whole file path
    ''' comes back joined with "/".
    ''' </summary>
    Public Function Get_RelativePath(ByVal strFile As String, ByVal strFatherPath As String) As String

        Dim CountIndex As Integer
        Dim arrPartsFile() As String
        Dim arrPartsFather() As String
        Dim NetworkFile As Boolean
        Dim I As Integer
        Dim IndexStop As Integer
        Dim strRelativePath As String = ""

        Try

            'If the path is empty
            If strFile = "" Then
                Return ""
            End If


            'CHECK - 1 - File
            NetworkFile = False
            If Check_NetworkPath(strFile) Then
                strFile = Mid(strFile, 3)
                NetworkFile = True
            End If

            'Split the File in path
            ReDim arrPartsFile(0)

            arrPartsFile = Split(strFile, "\")

            If arrPartsFile.Length - 1 = 0 Then
                arrPartsFile = Split(strFile, "/")

            End If


            If arrPartsFile(arrPartsFile.Length - 1) = "" Then
                ReDim Preserve arrPartsFile(arrPartsFile.Length - 1 - 1)
            End If

            If NetworkFile Then
                arrPartsFile(0) = "\\" + arrPartsFile(0)
            End If

            'CHECK - 2 - Father file
            NetworkFile = False
            If Check_NetworkPath(strFatherPath) Then
                strFatherPath = Mid(strFatherPath, 3)
                NetworkFile = True
            End If

            'Split the Father in path
            ReDim arrPartsFather(0)

            arrPartsFather = Split(strFatherPath, "\")

            If arrPartsFather.Length - 1 = 0 Then
                arrPartsFather = Split(strFatherPath, "/")

            End If


            If arrPartsFather(arrPartsFather.Length - 1) = "" Then
                ReDim Preserve arrPartsFather(arrPartsFather.Length - 1 - 1)
            End If

            If NetworkFile Then
                arrPartsFather(0) = "\\" + arrPartsFather(0)
            End If

            'Trova l'indice in cui inizia il percorso diverso
            CountIndex = 0
            ' Counts leading parts that are equal ignoring case, and stops at the first
            ' difference.
            For I = 0 To arrPartsFather.Length - 1
                If arrPartsFile.Length - 1 >= I Then
                    If UCase(arrPartsFile(I)) <> UCase(arrPartsFather(I)) Then
                        Exit For
                    Else
                        CountIndex = CountIndex + 1
                    End If
                End If
            Next I

            ' One ".." for each father part not shared: three father parts with two shared give
            ' IndexStop 1.
            If CountIndex = 0 Then
                IndexStop = 0
            Else
                IndexStop = arrPartsFather.Length + 1 - 1 - CountIndex
            End If

            For I = 1 To IndexStop
                strRelativePath = strRelativePath + ".." + "/"
            Next I

            For I = CountIndex To arrPartsFile.Length - 1 - 1
                strRelativePath = strRelativePath + arrPartsFile(I) + "/"
            Next I

            strRelativePath = strRelativePath + arrPartsFile(arrPartsFile.Length - 1)

            Return strRelativePath

        Catch oEx As System.Exception

            Throw oEx
        End Try


    End Function

#End Region

    ''' <summary>
    ''' Shortens a backslash path to its root, an ellipsis and the file name. Example: in
    ''' "C:\a\b\m.obj" the first two backslashes are at 3 and 5, and another follows, so the root is
    ''' "C:\a\...\" and the result "C:\a\...\m.obj". "C:\a\m.obj" and paths without backslashes come
    ''' back unchanged.
    ''' </summary>
    Public Function Get_PathShortFormat(ByVal v_strPath As String) As String

        Dim intIndex As Integer
        Dim intIndex1 As Integer
        Dim strRootPath As String


        Try
            'CHECK - 1 - Start with the net path \\server\
            intIndex = 0
            intIndex = InStr(intIndex + 1, v_strPath, "\")
            intIndex = InStr(intIndex + 1, v_strPath, "\")


            If intIndex = 0 Then
                'the index to first two backslash is not present
                'return the root standard C:\
                strRootPath = Mid(v_strPath, 1, InStr(1, v_strPath, "\"))
            Else
                'the index to first two backslash is present
                intIndex1 = InStr(intIndex + 1, v_strPath, "\")
                If intIndex1 > 0 Then
                    strRootPath = Mid(v_strPath, 1, intIndex) + "...\"
                Else
                    strRootPath = Mid(v_strPath, 1, intIndex)
                End If

            End If


            Dim strTempPath As String
            strTempPath = v_strPath

            intIndex = 1
            ' Each pass cuts through the next backslash. When none is left, InStr returns 0, Mid
            ' from 1 keeps the rest, and the loop ends holding only the file name.
            Do While intIndex > 0
                intIndex = InStr(1, strTempPath, "\")
                strTempPath = Mid(strTempPath, intIndex + 1)
            Loop

            'Return final Path
            Return strRootPath + strTempPath

        Catch oEx As Exception

            Dim ex As Exception = oEx

            Return v_strPath
        End Try


    End Function

    Public Function Check_NetworkPath(ByVal strPath As String) As Boolean

        If Mid(strPath, 1, 2) = "\\" Or Mid(strPath, 1, 2) = "//" Then
            Return True
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Like GetImportValue, but strValue is trimmed first, so extra spaces between fields give no
    ''' empty tokens, and no defaults apply. Example: "v 1.0 2.0" returns "v" and leaves "1.0 2.0".
    ''' </summary>
    Public Function GetWaveFrontValue(ByRef strValue As String) As String


        Dim Pos As Integer

        strValue = Trim(strValue)

        'Control in case the value is null
        Pos = InStr(1, strValue, " ")

        If Pos = 0 Then
            GetWaveFrontValue = strValue
            strValue = ""
        Else
            GetWaveFrontValue = Trim(Left(strValue, Pos))
            strValue = Right(strValue, Len(strValue) - Pos)
        End If


    End Function
    Public Function GetLine() As String

        Dim strChar As String
        Dim strTempLine As String
        Dim bolReturnLine As Boolean

        GetLine = ""
        ' A failing statement is skipped instead of raised, so errors do not reach the caller.
        On Error Resume Next


        If g_WFFileType = impFileType.Normal Then
            If Not EOF(1) Then GetLine = LineInput(1)

            ' Adds the line's length only, without its terminator.
            g_ByteNum = g_ByteNum + Len(GetLine)
        Else
            If g_WFFileType = impFileType.OnlyReturn Then
                strChar = ""
                strTempLine = ""

                ' Each pass appends the previous character, reads one more and counts it. For "ab"
                ' CR LF "cd", the first call returns "ab". The next call meets the LF as an empty
                ' line, clears strChar so it is not appended, and goes on to return "cd", so empty
                ' lines are never returned in this mode.
                Do

                    strTempLine = strTempLine + strChar
                    strChar = InputString(1, 1)
                    g_ByteNum += 1
                    bolReturnLine = strChar = vbLf Or strChar = Chr(13) Or EOF(1)

                    If bolReturnLine Then
                        If EOF(1) And strChar <> vbLf And strChar <> Chr(13) Then strTempLine = strTempLine + strChar
                        GetLine = strTempLine
                        If strTempLine = "" And Not EOF(1) Then
                            strChar = ""
                        Else
                            Exit Do
                        End If
                    End If

                Loop


            End If
        End If


    End Function

#End Region



End Module
