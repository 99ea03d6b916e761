' Loads a PLY polygon file into the inherited mesh. Setting FileName calls Load_File, which reads
' the header through file number 1 and records the format, the element counts and the vertex and
' face property layouts in fields. It then hands off to Load_Ascii or Load_Binary. Each loader
' closes file number 1 and reads the data with its own reader, then reopens it so Load_File's
' Finally can close it. Vertices and face index runs are collected in flat arrays, checked by
' Check_PoligonIndices and passed to Add_Vertices and Add_Poligons. Progress goes out through
' onLoading, and setting g_bEnd to True ends every read loop early.
Imports N3Dv1.N3DFile

Namespace N3DShape
	Public Class ImportPLY
		Inherits Mesh

		''' <summary>
		''' Next free slot in the flat vertex array. It grows by 3 per vertex, so after loading,
		''' m_lVertIndex \ 3 is the vertex count.
		''' </summary>
		Private m_lVertIndex As Integer
		''' <summary>
		''' Next free slot in the flat polygon array. It grows by a face's index count plus one,
		''' because each face is stored as its count followed by its indices.
		''' </summary>
		Private m_lPolyIndex As Integer
		''' <summary>
		''' Vertices read so far, minus one. It starts at -1, so the read loops stop when it reaches
		''' m_lVertexRow.
		''' </summary>
		Private m_VertexCount As Integer
		''' <summary>
		''' Triangle count minus one. A quad adds two.
		''' </summary>
		Private m_PoligonCountEx As Integer
		Private m_FileType As enumPly
		Private m_PlyMeshType As enumPlyMeshType
		''' <summary>
		''' Declared vertex count minus one. For example, "element vertex 8" gives 7, and the
		''' loaders then read 8 vertex records.
		''' </summary>
		Private m_lVertexRow As Integer
		Private m_lPoligonRow As Integer
		''' <summary>
		''' Each of these arrays starts with one element. Slot 0 is a placeholder, real entries
		''' begin at 1, and that is why every property loop starts at 1.
		''' </summary>
		Private m_arObjInfo() As PLYObjInfo
		Private m_arPropVertex() As PLYProperty
		Private m_arPropFace() As PLYProperty
		''' <summary>
		''' Public stop flag: when True, the header loop and every data loop exit at their next
		''' check.
		''' </summary>
		Public g_bEnd As Boolean
		''' <summary>
		''' File length plus one, used as the progress denominator. An empty file gives 1 rather
		''' than 0.
		''' </summary>
		Private m_ByteFile As Integer

		'Types
		Private Enum enumPly
			ply_Unknow = -1
			ply_Ascii = 0
			ply_bin_big = 1
			ply_bin_little = 2
		End Enum
		Private Structure PLYObjInfo
			Public InfoName As String
			Public InfoValue As Object
		End Structure
		''' <summary>
		''' A range_grid element is rejected while the header is parsed. Tristrips use a separate
		''' binary read path.
		''' </summary>
		Private Enum enumPlyMeshType
			plyMesh_Unknow = -1
			plyMesh_Faces = 0
			plyMesh_Range_grid = 1
			plyMesh_Tristrips = 2
		End Enum

		Private Enum enumPropType
			Prop_Unknow = -1
			Prop_Vertex = 0
			Prop_Face = 1
		End Enum
		''' <summary>
		''' For a list property, NumType holds the type of the leading count and ListType holds the
		''' type of the elements.
		''' </summary>
		Private Enum enumPropValueType
			PropValue_Unknow = -1
			PropValue_char = 0
			PropValue_short = 1
			PropValue_int = 2
			PropValue_float = 3
			PropValue_double = 4
			PropValue_list = 5
		End Enum

		Private Structure PLYProperty
			Public ValueType As enumPropValueType
			Public NumType As enumPropValueType
			Public ListType As enumPropValueType
			Public PropVar As enumPropVariable
		End Structure

		''' <summary>
		''' Only x, y and z are mapped. Vertex properties with any other name are read past and
		''' discarded.
		''' </summary>
		Private Enum enumPropVariable
			PropVar_Unknow = -1
			PropVar_x = 0
			PropVar_y = 1
			PropVar_z = 2
		End Enum

		''' <summary>
		''' Reports load progress as a percentage of m_ByteFile.
		''' </summary>
		Public Event onLoading(ByVal v_Percentage As Single)

		Public Sub New()
			g_WFFileType = impFileType.OnlyReturn
		End Sub

		''' <summary>
		''' Assigning through the FileName property loads the file at once, inside the constructor.
		''' </summary>
		Public Sub New(ByVal sFileName As String)
			g_WFFileType = impFileType.OnlyReturn
			FileName = sFileName
		End Sub

		Private m_strFileName As String
		''' <summary>
		''' Name of the last file that loaded to the end. The setter compares against it so that
		''' setting the same name again does not reload.
		''' </summary>
		Private m_strFileLoaded As String
		<System.ComponentModel.Editor(GetType(AttributeEditors.FileNameEditorPLY), GetType(System.Drawing.Design.UITypeEditor))> _
		Public Property FileName() As String
			Get
				Return m_strFileName
			End Get
			Set(ByVal strValue As String)
				' If Load_File throws, the exception leaves the setter and m_strFileLoaded keeps
				' its old value, so setting the same name again retries the load.
				If strValue <> m_strFileLoaded Then
					Load_File(strValue)
				End If
				m_strFileName = strValue
			End Set
		End Property

		''' <summary>
		''' Parses the header one line at a time, with GetWaveFrontValue taking successive words
		''' from each line. It then runs the loader that matches the declared format and centres the
		''' result.
		''' </summary>
		Private Sub Load_File(ByVal strFileName As String)
			Dim strLine As String = ""
			Dim strWord As String = ""
			Dim intPositionImp As Integer
			Dim blnFlagImp As Boolean
			Dim blnNextLine As Boolean
			Dim intVertexCount As Integer

			Try
				' Clear runs before the empty-name check, so an empty FileName also reaches it.
				Clear()
				GC.Collect()

				If strFileName = "" Then
					m_strFileLoaded = ""
					Exit Sub
				End If

				' FileLen raises FileNotFoundException for a missing file, which the first Catch
				' wraps with the path.
				m_ByteFile = FileLen(strFileName) + 1

				intPositionImp = -1
				blnFlagImp = False
				intVertexCount = -1
				m_FileType = enumPly.ply_Unknow
				m_PlyMeshType = enumPlyMeshType.plyMesh_Unknow
				blnNextLine = False
				' Resets the three arrays to just their placeholder slot, so nothing left from an
				' earlier load carries over.
				ReDim m_arObjInfo(0)
				ReDim m_arPropVertex(0)
				ReDim m_arPropFace(0)

				m_lVertIndex = 0
				m_lPolyIndex = 0
				m_VertexCount = -1
				m_PoligonCountEx = -1
				' Load_Binary also uses g_ByteNum as the number of header bytes to skip, so it
				' must start at zero before the first GetLine.
				g_ByteNum = 0
				m_strFileName = strFileName

				' The header is read through file number 1 in binary mode with a record length of
				' 1.
				FileOpen(1, strFileName, OpenMode.Binary, OpenAccess.Read, OpenShare.Default, 1)

				If EOF(1) = False Then
					strLine = GetLine()
					' The first line must be exactly "ply". An empty file skips this check and
					' fails later because no end_header is found.
					If strLine <> "ply" Then
						Throw New Exception("File format error!")
					End If
				End If
				Do Until EOF(1) Or g_bEnd Or strWord = "end_header"
					' GetProperty reads one line past the properties it collects and returns that
					' line. The flag makes the next pass parse the returned line instead of
					' reading a new one.
					If blnNextLine = False Then
						strLine = GetLine()
					Else
						blnNextLine = False
					End If
					strWord = GetWaveFrontValue(strLine)

					Select Case strWord
						Case "format"
							Dim strFormat As String
							strFormat = GetWaveFrontValue(strLine)
							Select Case strFormat
								Case "ascii"
									m_FileType = enumPly.ply_Ascii
								Case "binary_big_endian"
									m_FileType = enumPly.ply_bin_big
								Case "binary_little_endian"
									m_FileType = enumPly.ply_bin_little
							End Select
						Case "obj_info"
							Dim strInfo As String
							' Grows the array by one slot. Only the first two words after obj_info
							' are kept, as name and value.
							ReDim Preserve m_arObjInfo(m_arObjInfo.Length)
							strInfo = GetWaveFrontValue(strLine)
							m_arObjInfo(m_arObjInfo.Length - 1).InfoName = strInfo
							strInfo = GetWaveFrontValue(strLine)
							m_arObjInfo(m_arObjInfo.Length - 1).InfoValue = strInfo
						Case "element"
							Dim strElement As String
							strElement = GetWaveFrontValue(strLine)
							Select Case strElement
								Case "vertex"
									' Stores the count minus one, matching the loop bound
									' m_VertexCount < m_lVertexRow.
									m_lVertexRow = CInt(GetWaveFrontValue(strLine)) - 1
									strLine = GetProperty(enumPropType.Prop_Vertex)
									blnNextLine = True
								Case "face"
									m_PlyMeshType = enumPlyMeshType.plyMesh_Faces
									m_lPoligonRow = CInt(GetWaveFrontValue(strLine)) - 1
									strLine = GetProperty(enumPropType.Prop_Face)
									blnNextLine = True
								Case "range_grid"
									m_PlyMeshType = enumPlyMeshType.plyMesh_Range_grid
									Throw New Exception("Range Grid not supported!")
								' No count is read for tristrips. Load_Binary treats the strip
								' data as running to the end of the file.
								Case "tristrips"
									m_PlyMeshType = enumPlyMeshType.plyMesh_Tristrips
									strLine = GetProperty(enumPropType.Prop_Face)
									blnNextLine = True
							End Select

					End Select
					' Header progress comes from g_ByteNum, because file number 1 has no other
					' position exposed here.
					RaiseEvent onLoading(g_ByteNum / m_ByteFile * 100)
					Application.DoEvents()

				Loop

				If strWord = "end_header" Then
					' The header must declare a known format and a face or tristrips element, so a
					' file with only vertices fails here.
					If m_FileType = enumPly.ply_Unknow Or m_PlyMeshType = enumPlyMeshType.plyMesh_Unknow Then
						Throw New Exception("File format not supported!")
					End If

					Select Case m_FileType
						Case enumPly.ply_Ascii
							Load_Ascii()
						Case enumPly.ply_bin_big
							Load_Binary(BinaryType.bin_big)
						Case enumPly.ply_bin_little
							Load_Binary(BinaryType.bin_little)
					End Select
				Else
					Throw New Exception("File format error!")

				End If

				Get_Surface(0, -1)

				GC.Collect()

				m_lVertIndex = 0
				m_lPolyIndex = 0
				m_PoligonCountEx = -1
				m_strFileName = strFileName
				' Set only after every step has passed, so a failed load leaves the previous value
				' in place.
				m_strFileLoaded = strFileName
				Center()

			Catch ex As System.IO.FileNotFoundException
				Throw New Exception("File not Found Exception! (" & strFileName & ")", ex)
			Catch ex As Exception
				Throw ex
			Finally
				' Closes file number 1 on success and on failure. Both loaders reopen it before
				' returning, so this close always has an open file.
				FileClose(1)
			End Try

		End Sub

		''' <summary>
		''' Reads the property lines that follow an element line and appends one PLYProperty per
		''' line to the vertex or face array. It stops at the next element line, end_header or end
		''' of file. The last line read is returned, so the caller can parse the element or
		''' end_header line that ended the loop.
		''' </summary>
		Private Function GetProperty(ByVal PropType As enumPropType) As String
			Dim strLine As String = ""
			Dim strWord As String = ""
			GetProperty = ""

			Do Until EOF(1) Or g_bEnd Or strWord = "end_header" Or strWord = "element"
				' These locals have no initializer inside the loop, so in Visual Basic they keep
				' their value from the previous pass. A type word that matches no case below
				' therefore keeps the previous property's type, and the first pass starts at 0,
				' which is PropValue_char.
				Dim PropValueType As enumPropValueType
				Dim PropNumType As enumPropValueType
				Dim PropListType As enumPropValueType
				Dim PropVar As enumPropVariable

				strLine = GetLine()
				GetProperty = strLine
				strWord = GetWaveFrontValue(strLine)

				Select Case strWord
					Case "property"
						strWord = GetWaveFrontValue(strLine)

						Select Case strWord
							' Signed and unsigned forms map to the same entry, so only the value
							' width is recorded.
							Case "char", "uchar", "int8", "uint8"
								PropValueType = enumPropValueType.PropValue_char
							Case "short", "ushort", "int16", "uint16"
								PropValueType = enumPropValueType.PropValue_short
							Case "int", "uint", "int32", "uint32"
								PropValueType = enumPropValueType.PropValue_int
							Case "float", "float32"
								PropValueType = enumPropValueType.PropValue_float
							Case "double", "float64"
								PropValueType = enumPropValueType.PropValue_double
							Case "list"
								PropValueType = enumPropValueType.PropValue_list
						End Select

						Select Case PropValueType
							' A list line carries a count type and an element type. For example,
							' "property list uchar int vertex_indices" gives NumType char and
							' ListType int.
							Case enumPropValueType.PropValue_list
								PropVar = enumPropVariable.PropVar_Unknow
								strWord = GetWaveFrontValue(strLine)

								Select Case strWord
									Case "char", "uchar", "int8", "uint8"
										PropNumType = enumPropValueType.PropValue_char
									Case "short", "ushort", "int16", "uint16"
										PropNumType = enumPropValueType.PropValue_short
									Case "int", "uint", "int32", "uint32"
										PropNumType = enumPropValueType.PropValue_int
								End Select

								strWord = GetWaveFrontValue(strLine)
								Select Case strWord
									Case "char", "uchar", "int8", "uint8"
										PropListType = enumPropValueType.PropValue_char
									Case "short", "ushort", "int16", "uint16"
										PropListType = enumPropValueType.PropValue_short
									Case "int", "uint", "int32", "uint32"
										PropListType = enumPropValueType.PropValue_int
									Case "float", "float32"
										PropListType = enumPropValueType.PropValue_float
									Case "double", "float64"
										PropValueType = enumPropValueType.PropValue_double
								End Select
							Case Else
								' For a scalar property the next word is its name, which decides
								' which coordinate the value fills.
								strWord = GetWaveFrontValue(strLine)

								Select Case strWord
									Case "x"
										PropVar = enumPropVariable.PropVar_x
									Case "y"
										PropVar = enumPropVariable.PropVar_y
									Case "z"
										PropVar = enumPropVariable.PropVar_z
									Case Else
										PropVar = enumPropVariable.PropVar_Unknow
								End Select
						End Select

						Select Case PropType
							Case enumPropType.Prop_Vertex
								ReDim Preserve m_arPropVertex(m_arPropVertex.Length)
								With m_arPropVertex(m_arPropVertex.Length - 1)
									.ValueType = PropValueType
									.PropVar = PropVar
									.NumType = PropNumType
									.ListType = PropListType
								End With

							Case enumPropType.Prop_Face
								ReDim Preserve m_arPropFace(m_arPropFace.Length)
								With m_arPropFace(m_arPropFace.Length - 1)
									.ValueType = PropValueType
									.PropVar = PropVar
									.NumType = PropNumType
									.ListType = PropListType
								End With
						End Select


				End Select

				RaiseEvent onLoading(g_ByteNum / m_ByteFile * 100)
				Application.DoEvents()
			Loop

		End Function

		''' <summary>
		''' Reads the binary body with a reader set to the given byte order. It first skips the
		''' header bytes counted in g_ByteNum. Each vertex or face record is then read property by
		''' property in header order, because the records are packed in that order. Any property
		''' that is not needed is still read past, which keeps the byte position aligned.
		''' </summary>
		Private Sub Load_Binary(ByVal v_FileBinType As N3Dv1.N3DFile.BinaryType)
			Dim strLine As String = ""
			Dim sglPercentage As Single = 0
			Dim arVertex((-1)) As Single
			Dim arPoligon((-1)) As Integer
			Dim i As Integer
			Dim lVertexBlock As Integer
			Dim lPolyBlock As Integer
			Dim lCount As Integer
			Dim fDedX As Single
			Dim fDedY As Single
			Dim fDedZ As Single
			Dim PropTypeValue As enumPropValueType
			Dim PropTypeNum As enumPropValueType
			Dim PropTypeList As enumPropValueType
			Dim NumFaces As Integer
			Dim intContFaces As Integer

			FileClose(1)
			Dim file As N3DFileBinaryReader = Nothing
			Try

				file = N3Dv1.N3DFile.FileManager.OpenBinaryFile(m_strFileName, v_FileBinType)
				file.ReadBytes(g_ByteNum)

				' Starting from m_VertexCount = -1, this loop runs m_lVertexRow + 1 times, once
				' per declared vertex.
				Do While file.ByteIndex < file.Length And g_bEnd = False And m_VertexCount < m_lVertexRow
					For i = 1 To m_arPropVertex.Length - 1
						Dim j As Integer = i
						Select Case m_arPropVertex(j).PropVar
							Case enumPropVariable.PropVar_x
								If m_arPropVertex(j).ValueType = enumPropValueType.PropValue_float Then
									fDedX = file.getBinarySingle()
								Else
									' getBinaryValue returns an Object, which is converted to
									' Single here. A type it does not handle returns Nothing,
									' which converts to 0.
									fDedX = getBinaryValue(file, m_arPropVertex(j).ValueType)
								End If
							Case enumPropVariable.PropVar_y
								If m_arPropVertex(j).ValueType = enumPropValueType.PropValue_float Then
									fDedY = file.getBinarySingle()
								Else
									fDedY = getBinaryValue(file, m_arPropVertex(j).ValueType)
								End If
							Case enumPropVariable.PropVar_z
								If m_arPropVertex(j).ValueType = enumPropValueType.PropValue_float Then
									fDedZ = file.getBinarySingle()
								Else
									fDedZ = getBinaryValue(file, m_arPropVertex(j).ValueType)
								End If
							Case Else
								getBinaryReadNext(file, m_arPropVertex(j).ValueType)
						End Select
					Next

					m_VertexCount += 1

					' Grows the array to upper bound (index + 2) * 2. For example, the first
					' vertex gives upper bound 4 (5 slots), the second, at index 3, needs slot 5
					' and grows it to upper bound 10, and the next growth comes at index 9.
					If m_lVertIndex + 2 > arVertex.Length - 1 Then ReDim Preserve arVertex((m_lVertIndex + 2) * 2)
					' Every coordinate is multiplied by 10 as it is stored.
					arVertex(m_lVertIndex) = fDedX * 10
					arVertex(m_lVertIndex + 1) = fDedY * 10
					arVertex(m_lVertIndex + 2) = fDedZ * 10

					m_lVertIndex += 3

					' Rounds progress to a tenth of a percent, for example 1234 / 10001 * 1000 =
					' 123.39, which rounds to 123 and gives 12.3. The event and DoEvents run only
					' when this rounded value changes.
					If CSng(CInt(CSng(file.ByteIndex / m_ByteFile * 1000)) / 10) <> sglPercentage Then
						sglPercentage = CInt(CSng(file.ByteIndex / m_ByteFile * 1000)) / 10
						RaiseEvent onLoading(sglPercentage)
						Application.DoEvents()
					End If
				Loop

				If m_lVertIndex > 0 Then
					' Trims the array to the filled slots before passing it on.
					ReDim Preserve arVertex(m_lVertIndex - 1)
					Add_Vertices(arVertex)
					ReDim arVertex(-1)
					arVertex = Nothing
				End If

				' In tristrips files, the list count before the strip indices is read and dropped
				' once. From then on the indices are read one at a time as a continuous stream.
				If m_PlyMeshType = enumPlyMeshType.plyMesh_Tristrips Then
					For i = 1 To m_arPropFace.Length - 1
						Dim j As Integer = i
						Select Case m_arPropFace(j).ValueType
							Case enumPropValueType.PropValue_list
								getBinaryReadNext(file, m_arPropFace(j).NumType)
							Case Else
						End Select
					Next
				End If

				' Tristrips skip the face count test, so this loop runs to the end of the file or
				' until g_bEnd is set.
				Do While file.ByteIndex < file.Length And g_bEnd = False And (intContFaces <= m_lPoligonRow Or m_PlyMeshType = enumPlyMeshType.plyMesh_Tristrips)
					If m_PlyMeshType = enumPlyMeshType.plyMesh_Tristrips Then
						Dim cont As Integer = 0
						Dim aTriangleTemp(0) As Integer
						Dim Sentido As Boolean = False
						' A -1 in the stream ends the current strip. The outer loop then starts a
						' new strip with an empty window and the winding reset.
						Do While file.ByteIndex < file.Length And g_bEnd = False And cont > -1
							For i = 1 To m_arPropFace.Length - 1
								Dim j As Integer = i
								Select Case m_arPropFace(j).ValueType
									Case enumPropValueType.PropValue_list
										If m_arPropFace(j).ListType = enumPropValueType.PropValue_int Then
											cont = file.getBinaryInteger()
										Else
											cont = getBinaryValue(file, m_arPropFace(j).ListType)
										End If

										If cont > -1 Then
											' aTriangleTemp is a window whose slot 0 is unused.
											' The first two indices are appended, the third
											' completes a triangle, and each later index slides
											' the window by one.
											If aTriangleTemp.Length - 1 >= 2 And aTriangleTemp.Length - 1 <= 3 Then

												If aTriangleTemp.Length - 1 = 2 Then
													ReDim Preserve aTriangleTemp(aTriangleTemp.Length)
													aTriangleTemp(aTriangleTemp.Length - 1) = cont
												Else
													aTriangleTemp(1) = aTriangleTemp(2)
													aTriangleTemp(2) = aTriangleTemp(3)
													aTriangleTemp(3) = cont
												End If

												If m_lPolyIndex + 3 > arPoligon.Length - 1 Then ReDim Preserve arPoligon((m_lPolyIndex + 3) * 2)

												arPoligon(m_lPolyIndex) = 3
												' The winding flips on each triangle so they all
												' face the same way. For example, the strip 0 1 2 3
												' gives (0,1,2), then (3,2,1).
												If Not Sentido Then
													arPoligon(m_lPolyIndex + 1) = aTriangleTemp(1)
													arPoligon(m_lPolyIndex + 2) = aTriangleTemp(2)
													arPoligon(m_lPolyIndex + 3) = aTriangleTemp(3)
												Else
													arPoligon(m_lPolyIndex + 1) = aTriangleTemp(3)
													arPoligon(m_lPolyIndex + 2) = aTriangleTemp(2)
													arPoligon(m_lPolyIndex + 3) = aTriangleTemp(1)
												End If
												Sentido = Not (Sentido)

												m_lPolyIndex += 4
												m_PoligonCountEx += 1

												intContFaces += 1
											Else
												ReDim Preserve aTriangleTemp(aTriangleTemp.Length)
												aTriangleTemp(aTriangleTemp.Length - 1) = cont
											End If
										End If
									Case Else
										getBinaryReadNext(file, m_arPropFace(j).ValueType)
								End Select
							Next

							If CSng(CInt(CSng(file.ByteIndex / m_ByteFile * 1000)) / 10) <> sglPercentage Then
								sglPercentage = CInt(CSng(file.ByteIndex / m_ByteFile * 1000)) / 10
								RaiseEvent onLoading(sglPercentage)
								Application.DoEvents()
							End If
						Loop
					Else
						' Faces are read one record at a time. A list property supplies the vertex
						' count followed by that many indices.
						For i = 1 To m_arPropFace.Length - 1
							Dim j As Integer = i
							Select Case m_arPropFace(j).ValueType
								Case enumPropValueType.PropValue_list

									If m_PlyMeshType = enumPlyMeshType.plyMesh_Tristrips Then
										NumFaces = 3
									Else
										PropTypeNum = m_arPropFace(j).NumType
										If PropTypeNum = enumPropValueType.PropValue_char Then
											NumFaces = file.getBinaryChar()
										Else
											NumFaces = getBinaryValue(file, PropTypeNum)
										End If
									End If

									PropTypeList = m_arPropFace(j).ListType

									' Only triangles and quads are stored, and a quad counts as
									' two triangles in m_PoligonCountEx. For any other vertex
									' count, the indices are read and dropped so the position
									' stays aligned.
									Select Case NumFaces
										Case 3

											If m_lPolyIndex + 3 > arPoligon.Length - 1 Then ReDim Preserve arPoligon((m_lPolyIndex + 3) * 2)

											' A triangle with indices 0 1 2 written at slot 0
											' becomes [3,0,1,2], and the next face starts at slot
											' 4.
											arPoligon(m_lPolyIndex) = 3
											If PropTypeList = enumPropValueType.PropValue_int Then
												arPoligon(m_lPolyIndex + 1) = file.getBinaryInteger()
												arPoligon(m_lPolyIndex + 2) = file.getBinaryInteger()
												arPoligon(m_lPolyIndex + 3) = file.getBinaryInteger()
											Else
												arPoligon(m_lPolyIndex + 1) = getBinaryValue(file, PropTypeList)
												arPoligon(m_lPolyIndex + 2) = getBinaryValue(file, PropTypeList)
												arPoligon(m_lPolyIndex + 3) = getBinaryValue(file, PropTypeList)

											End If

											m_lPolyIndex += 4
											m_PoligonCountEx += 1

											intContFaces += 1

										Case 4

											If m_lPolyIndex + 4 > arPoligon.Length - 1 Then ReDim Preserve arPoligon((m_lPolyIndex + 4) * 2)

											arPoligon(m_lPolyIndex) = 4
											If PropTypeList = enumPropValueType.PropValue_int Then
												arPoligon(m_lPolyIndex + 1) = file.getBinaryInteger()
												arPoligon(m_lPolyIndex + 2) = file.getBinaryInteger()
												arPoligon(m_lPolyIndex + 3) = file.getBinaryInteger()
												arPoligon(m_lPolyIndex + 4) = file.getBinaryInteger()
											Else
												arPoligon(m_lPolyIndex + 1) = getBinaryValue(file, PropTypeList)
												arPoligon(m_lPolyIndex + 2) = getBinaryValue(file, PropTypeList)
												arPoligon(m_lPolyIndex + 3) = getBinaryValue(file, PropTypeList)
												arPoligon(m_lPolyIndex + 4) = getBinaryValue(file, PropTypeList)
											End If


											m_lPolyIndex += 5
											m_PoligonCountEx += 2

											intContFaces += 1

										Case Else
											For lCount = 1 To NumFaces
												getBinaryReadNext(file, PropTypeList)
											Next
									End Select

								Case Else
									getBinaryReadNext(file, m_arPropFace(j).ValueType)
							End Select 'lectura de datos
						Next

						If CSng(CInt(CSng(file.ByteIndex / m_ByteFile * 1000)) / 10) <> sglPercentage Then
							sglPercentage = CInt(CSng(file.ByteIndex / m_ByteFile * 1000)) / 10
							RaiseEvent onLoading(sglPercentage)
							Application.DoEvents()
						End If
					End If
				Loop

				If m_lPolyIndex > 0 Then
					ReDim Preserve arPoligon(m_lPolyIndex - 1)
					' Checks every index against the number of vertices read before the array
					' reaches the mesh.
					Check_PoligonIndices(arPoligon, m_lVertIndex \ 3)
					Add_Poligons(arPoligon, 0)
					ReDim arPoligon(-1)
					arPoligon = Nothing
				End If

			Catch ex As Exception
				Throw ex
			Finally
				If file IsNot Nothing Then
					file.Dispose()
				End If
				' Reopens file number 1 so the FileClose in Load_File's Finally has an open file
				' to close.
				FileOpen(1, m_strFileName, OpenMode.Binary, OpenAccess.Read, OpenShare.Default, 1)
			End Try

		End Sub

		''' <summary>
		''' Walks the flat array one run at a time, where each run is a count n followed by n
		''' indices. It throws if a count is negative, if a run passes the end of the array, or if
		''' an index is outside 0 to lVertexCount - 1. For example, [3,0,1,2] with 3 vertices
		''' passes, and [3,0,1,3] fails.
		''' </summary>
		Private Sub Check_PoligonIndices(ByVal arPoligon() As Integer, ByVal lVertexCount As Integer)
			Dim k As Integer = 0
			Do While k < arPoligon.Length
				Dim n As Integer = arPoligon(k)
				If n < 0 OrElse k + n >= arPoligon.Length Then
					Throw New Exception("File format error!")
				End If
				For l As Integer = 1 To n
					If arPoligon(k + l) < 0 OrElse arPoligon(k + l) >= lVertexCount Then
						Throw New Exception("File format error!")
					End If
				Next
				k += n + 1
			Loop
		End Sub

		''' <summary>
		''' Reads one value of the given type and returns it boxed. For unknown or list types it
		''' returns Nothing, which the callers' conversions turn into 0.
		''' </summary>
		Private Function getBinaryValue(ByRef v_File As N3Dv1.N3DFile.N3DFileBinaryReader, ByVal v_ValueType As enumPropValueType) As Object
			Select Case v_ValueType
				Case enumPropValueType.PropValue_char
					Return v_File.getBinaryChar()
				Case enumPropValueType.PropValue_short
					Return v_File.getBinaryShort()
				Case enumPropValueType.PropValue_int
					Return v_File.getBinaryInteger()
				Case enumPropValueType.PropValue_float
					Return v_File.getBinarySingle()
				Case enumPropValueType.PropValue_double
					Return v_File.getBinaryDouble()
			End Select
		End Function

		''' <summary>
		''' Moves the reader past one value of the given width. Unknown and list types move it by
		''' nothing.
		''' </summary>
		Private Sub getBinaryReadNext(ByRef v_File As N3Dv1.N3DFile.N3DFileBinaryReader, ByVal v_ValueType As enumPropValueType)
			Select Case v_ValueType
				Case enumPropValueType.PropValue_char
					v_File.getBinaryReadNext(N3DFile.ValueType.[char])
				Case enumPropValueType.PropValue_short
					v_File.getBinaryReadNext(N3DFile.ValueType.[short])
				Case enumPropValueType.PropValue_int
					v_File.getBinaryReadNext(N3DFile.ValueType.int)
				Case enumPropValueType.PropValue_float
					v_File.getBinaryReadNext(N3DFile.ValueType.float)
				Case enumPropValueType.PropValue_double
					v_File.getBinaryReadNext(N3DFile.ValueType.[double])
			End Select
		End Sub

		''' <summary>
		''' Reads an ASCII body with a StreamReader, first skipping every line up to end_header.
		''' Each vertex line gives its first three space-separated tokens as x, y and z, in the
		''' invariant culture and whatever the header's property order, and any extra tokens are
		''' ignored. Each face line starts with its vertex count.
		''' </summary>
		Private Sub Load_Ascii()
			Dim strLine As String = ""
			Dim sglPercentage As Single = 0
			Dim i As Integer
			Dim intContFaces As Integer
			Dim NumFaces As Integer
			Dim aVertex(2) As String
			Dim arVertex((-1)) As Single
			Dim arPoligon((-1)) As Integer
			Dim arValue() As String

			FileClose(1)
			Dim file As New IO.StreamReader(m_strFileName)
			Try
				strLine = ""
				Do While file.EndOfStream = False And g_bEnd = False And strLine <> "end_header"
					strLine = file.ReadLine
				Loop

				Do While file.EndOfStream = False And g_bEnd = False And m_VertexCount < m_lVertexRow
					strLine = file.ReadLine
					m_VertexCount += 1

					aVertex = Split(strLine, " ")

					If m_lVertIndex + 2 > arVertex.Length - 1 Then ReDim Preserve arVertex((m_lVertIndex + 2) * 2)

					arVertex(m_lVertIndex) = Single.Parse(aVertex(0), System.Globalization.CultureInfo.InvariantCulture) * 10
					arVertex(m_lVertIndex + 1) = Single.Parse(aVertex(1), System.Globalization.CultureInfo.InvariantCulture) * 10
					arVertex(m_lVertIndex + 2) = Single.Parse(aVertex(2), System.Globalization.CultureInfo.InvariantCulture) * 10

					m_lVertIndex += 3

					' BaseStream.Position moves in buffered blocks, so this percentage runs ahead
					' of the line being parsed.
					If CSng(CInt(CSng(file.BaseStream.Position / m_ByteFile * 1000)) / 10) <> sglPercentage Then
						sglPercentage = CInt(CSng(file.BaseStream.Position / m_ByteFile * 1000)) / 10
						RaiseEvent onLoading(sglPercentage)
						Application.DoEvents()
					End If

				Loop

				If m_lVertIndex > 0 Then
					ReDim Preserve arVertex(m_lVertIndex - 1)
					Add_Vertices(arVertex)
				End If

				Do While file.EndOfStream = False And g_bEnd = False And intContFaces <= m_lPoligonRow
					strLine = file.ReadLine
					' This count goes up for every face line, including those that are skipped, so
					' the loop reads exactly m_lPoligonRow + 1 lines.
					intContFaces += 1

					arValue = Split(strLine, " ")
					NumFaces = CInt(arValue(0))

					' Face lines with a count other than 3 or 4 match neither case and are
					' dropped.
					Select Case NumFaces
						Case 3

							If m_lPolyIndex + 3 > arPoligon.Length - 1 Then ReDim Preserve arPoligon((m_lPolyIndex + 3) * 2)

							arPoligon(m_lPolyIndex) = NumFaces
							arPoligon(m_lPolyIndex + 1) = CInt(arValue(1))
							arPoligon(m_lPolyIndex + 2) = CInt(arValue(2))
							arPoligon(m_lPolyIndex + 3) = CInt(arValue(3))

							m_lPolyIndex += 4
							m_PoligonCountEx += 1

						Case 4

							If m_lPolyIndex + 4 > arPoligon.Length - 1 Then ReDim Preserve arPoligon((m_lPolyIndex + 4) * 2)

							arPoligon(m_lPolyIndex) = NumFaces
							arPoligon(m_lPolyIndex + 1) = CInt(arValue(1))
							arPoligon(m_lPolyIndex + 2) = CInt(arValue(2))
							arPoligon(m_lPolyIndex + 3) = CInt(arValue(3))
							arPoligon(m_lPolyIndex + 4) = CInt(arValue(4))

							m_lPolyIndex += 5
							m_PoligonCountEx += 2

					End Select

					If CSng(CInt(CSng(file.BaseStream.Position / m_ByteFile * 1000)) / 10) <> sglPercentage Then
						sglPercentage = CInt(CSng(file.BaseStream.Position / m_ByteFile * 1000)) / 10
						RaiseEvent onLoading(sglPercentage)
						Application.DoEvents()
					End If


				Loop

				If m_lPolyIndex > 0 Then
					ReDim Preserve arPoligon(m_lPolyIndex - 1)
					Check_PoligonIndices(arPoligon, m_lVertIndex \ 3)
					Add_Poligons(arPoligon, 0)
				End If

			Catch ex As Exception
				Throw ex
			Finally
				If file IsNot Nothing Then
					file.Close()
					file.Dispose()
				End If
				FileOpen(1, m_strFileName, OpenMode.Binary, OpenAccess.Read, OpenShare.Default, 1)
			End Try


		End Sub

		'New attributes and properties
		Public Overrides Sub SetSchemas(ByVal Schemas As System.Collections.Generic.List(Of N3DXML.N3DSchemaType))
			' Registers this type's schema, with inner schemas for the base types whose attributes
			' it also writes.
			Dim Schema As New N3DXML.N3DSchemaType("N3Dv1.N3DShape.ImportPLY", "Schemas/N3Dv1.N3DShape.ImportPLY.v1.0.xsd", Nothing, 1, "")
			Schema.InnerSchemas = New System.Collections.Generic.List(Of N3DXML.N3DSchemaType)
			Schema.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DElement", "Schemas/N3Dv1.N3DElement.xsd", Nothing, 1, ""))
			Schema.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DNode.BaseNode", "Schemas/N3Dv1.N3DNode.BaseNode.v1.0.xsd", Nothing, 1, ""))
			Schema.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DNode.Connection.Shape", "Schemas/N3Dv1.N3DNode.Connection.Shape.v1.0.xsd", Nothing, 1, ""))
			Schema.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DNode.Connections", "Schemas/N3Dv1.N3DNode.Connections.v1.0.xsd", Nothing, 1, ""))
			Schema.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DShape.BaseShape", "Schemas/N3Dv1.N3DShape.BaseShape.v1.0.xsd", Nothing, 1, ""))
			Schemas.Add(Schema)
		End Sub

		'Write new attributes
		Friend Overrides Sub WriteAttributes(ByRef Attributes As N3DXML.N3DXMLAttributes)
			MyBase.WriteAttributes(Attributes)
			' Stores the path relative to the directory of N3DXML.FilePath, so moving the document
			' and the PLY file together keeps them linked.
			Attributes.Add(New N3DXML.N3DXMLAttribute("filename", modFile.Get_RelativePath(m_strFileName, System.IO.Path.GetDirectoryName(N3DXML.FilePath))))
		End Sub

		'Read new attributes
		Friend Overrides Sub ReadAttributes(ByRef Attributes As N3DXML.N3DXMLAttributes)
			' Assigning FileName through the property loads the file before the base attributes
			' are read.
			FileName = modFile.Get_AbsolutePath(Attributes.Read("filename", True), System.IO.Path.GetDirectoryName(N3DXML.FilePath))
			MyBase.ReadAttributes(Attributes)
		End Sub

	End Class
End Namespace
