' Reads a mesh from a tagged text file into the inherited Mesh storage. Load opens the file and
' reads rows until it reaches a header row. It returns -1 if Tag_CheckOpen holds for all eight
' section tags. Otherwise it hands each "<OBJECTS>" row to ImportObjects, which passes the first
' "<OBJECT>" to Import. Import sends each "<VERTEX>", "<POLIGON>" and "<NORMALSMOOTH>" block to
' its reader. All readers advance one shared row cursor through GetRowFile, and a True result from
' it ends every loop. Polygon blocks must come before their normal block, because the normal table
' offsets are computed from PoligonsCount.
Imports N3Dv1.N3Dinstance

Namespace N3DShape

Public Class MeshCompatibily
		Inherits Mesh

		''' <summary>
		''' Cleared at the start of each Import; when it is True at the end of an object, Import
		''' returns -2 instead of 0.
		''' </summary>
		Private m_Compatibily_SaveAgain As Boolean
		''' <summary>
		''' Set to 1000000 at the start of each Import.
		''' </summary>
		Private m_FileNow3DExtendVersion As Integer
		Private m_FileNow3DVersion As Integer

		''' <summary>
		''' Returns 0 when every object read reports 0, -1 when the header test fails, and otherwise
		''' the first nonzero object result. On any exception the file is closed and the error is
		''' rethrown wrapped in N3DException.
		''' </summary>
		Public Function Load(ByVal strFileName As String) As Integer

			' Local variables
			Dim iObject As Long
			Dim lRowLoaded As Boolean
			Dim lReturnVal As Integer
			Dim strHeader As String = ""

			Try

				lReturnVal = 0
				lRowLoaded = True
				LoadFile(strFileName)

				' ========================================================
				' Position the pointer at the start area Cameras 
				' ========================================================

				' Cerca la prima sezione dei primitivi
				Do	' Recover file header	--> Cerco la struttura del file
					' If the file ends here, strHeader keeps the last row read, and the structure
					' test below runs on that row.
					If GetRowFile(strHeader) Then
						Exit Do
					End If
				Loop Until Not Tag_CheckOpen("CAMERA", strHeader) Or Not Tag_CheckOpen("LIGHT", strHeader) Or Not Tag_CheckOpen("MATERIAL", strHeader) Or Not Tag_CheckOpen("OBJECT", strHeader) Or Not Tag_CheckOpen("CAMERAS", strHeader) Or Not Tag_CheckOpen("LIGHTS", strHeader) Or Not Tag_CheckOpen("MATERIALS", strHeader) Or Not Tag_CheckOpen("OBJECTS", strHeader)

				' STEP 1, identifico il file per la sua struttura
				If Tag_CheckOpen("CAMERA", strHeader) _
						And Tag_CheckOpen("LIGHT", strHeader) _
						And Tag_CheckOpen("MATERIAL", strHeader) _
						And Tag_CheckOpen("OBJECT", strHeader) _
						And Tag_CheckOpen("CAMERAS", strHeader) _
						And Tag_CheckOpen("LIGHTS", strHeader) _
						And Tag_CheckOpen("MATERIALS", strHeader) _
						And Tag_CheckOpen("OBJECTS", strHeader) Then
					' The early return skips the CloseFile at the end of the Try block, so the
					' file is closed here.
					CloseFile()
					Return -1
				End If

				' ********************************************
				' SEZIONE OBJECTS
				' ********************************************

				Do While EofFile() = False
					' Verifica tipo sezione
					Select Case strHeader
						Case "<OBJECTS>"
							iObject = ImportObjects()
							' Ritorno valore se esiste un Object non caricato
							If iObject <> 0 And lReturnVal = 0 Then
								lReturnVal = CInt(iObject)
							End If
					End Select
					' Advances the shared cursor; ImportObjects has already moved it past the rows
					' it consumed.
					If GetRowFile(strHeader) Then
						Exit Do
					End If
				Loop

				' Close the file reading a new data
				CloseFile()

			Catch ex As Exception
				' Releases the file before rethrowing, so a failed load leaves no handle open.
				CloseFile()
				Throw New N3DException.Exception(ex)
			End Try

			' Stato di caricamento da controllare
			Return lReturnVal

		End Function

		' ======================================================================================
		' IMPORT_OBJECTS module
		' ======================================================================================
		Private Function ImportObjects() As Long
			' Reads rows until Tag_CheckClose ends the loop. The loop stops after the first
			' "<OBJECT>": a nonzero result is returned at once, and a zero result falls through to
			' the default return of 0.
			Dim iObject As Long
			Dim strHeader As String = ""

			' Load with no DataTree
			Call GetRowFile(strHeader)
			Do While Tag_CheckClose("OBJECTS", strHeader)
				Select Case CType(GetImportValue(strHeader, N3DImportValue.N3DHeader), String)
					Case "<OBJECT>"
						iObject = Me.ImportObject()
						If iObject = 0 Then
							Exit Do
						Else
							Return iObject
						End If
				End Select
				If GetRowFile(strHeader) Then
					Exit Do
				End If
			Loop

		End Function

		' ======================================================================================
		' IMPORT_OBJECT module
		' ======================================================================================
		Private Function ImportObject() As Long
			Return Import()
		End Function

		''' <summary>
		''' Hides the base Import. It reads blocks until the OBJECT closing tag and returns -2 if
		''' m_Compatibily_SaveAgain was set, else 0. If the file ends inside the object, Exit
		''' Function returns the default 0 without checking the flag.
		''' </summary>
		Friend Shadows Function Import() As Long

			' Local variables
			Dim strHeader As String = ""
			Dim lReturnVal As Long

			' Default values
			m_Compatibily_SaveAgain = False
			lReturnVal = 0
			m_FileNow3DExtendVersion = 1000000
			m_FileNow3DVersion = 0

			' Load Data
			Call GetRowFile(strHeader)
			Do While Tag_CheckClose("OBJECT", strHeader)
				Select Case strHeader
					Case "<VERTEX>" : Me.Import_Vertex()
					' FinishCompute runs right after each polygon block, before any following
					' NORMALSMOOTH block is read.
					Case "<POLIGON>" : Me.Import_Poligon() : Me.FinishCompute()

					Case "<NORMALSMOOTH>" : Me.Import_NormalSmooth()
				End Select

				If GetRowFile(strHeader) Then
					Exit Function
				End If
			Loop

			' Exit Formula
			If m_Compatibily_SaveAgain Then
				Return -2
			End If
			Return lReturnVal

		End Function
		' ======================================================================================
		' IMPORT_VERTEX module
		' ======================================================================================
		Private Sub Import_Vertex()

			' Local variables
			Dim strHeader As String = ""

			' Importazione dei Primitives
			Call GetRowFile(strHeader)
			Do While Tag_CheckClose("VERTEX", strHeader)
				' Legge i dati
				Select Case CType(GetImportValue(strHeader, N3DImportValue.N3DHeader), String)
					' The three GetImportValue calls on the same row are taken in order as X, Y
					' and Z.
					Case "V"	' Header
						' ADD VERTEX
						Call Me.Add_Vertex( _
							CType(GetImportValue(strHeader, N3DImportValue.N3DNumericSingle), Single), _
							CType(GetImportValue(strHeader, N3DImportValue.N3DNumericSingle), Single), _
							CType(GetImportValue(strHeader, N3DImportValue.N3DNumericSingle), Single))
				End Select
				If GetRowFile(strHeader) Then
					Exit Do
				End If
			Loop

		End Sub
		' ======================================================================================
		' IMPORT_POLIGONS module
		' ======================================================================================
		Private Sub Import_Poligon()

			' Local variables
			Dim strHeader As String = ""

			Call GetRowFile(strHeader)
			Do While Tag_CheckClose("POLIGON", strHeader)
				Select Case CType(GetImportValue(strHeader, N3DImportValue.N3DHeader), String)
					' A "P3" row carries three vertex indices; a "P4" row carries four, passed on
					' to Add_Poligon4Edge.
					Case "P3"	' Header
						Call Me.Add_Poligon( _
							CType(GetImportValue(strHeader, N3DImportValue.N3DNumericLong), Integer), _
							CType(GetImportValue(strHeader, N3DImportValue.N3DNumericLong), Integer), _
							CType(GetImportValue(strHeader, N3DImportValue.N3DNumericLong), Integer))

					Case "P4"	' Header - Cambia su 4 edge !
						Call Me.Add_Poligon4Edge( _
							CType(GetImportValue(strHeader, N3DImportValue.N3DNumericLong), Integer), _
							CType(GetImportValue(strHeader, N3DImportValue.N3DNumericLong), Integer), _
							CType(GetImportValue(strHeader, N3DImportValue.N3DNumericLong), Integer), _
							CType(GetImportValue(strHeader, N3DImportValue.N3DNumericLong), Integer))

				End Select

				If GetRowFile(strHeader) Then
					Exit Do
				End If
			Loop

		End Sub
		' ======================================================================================
		' IMPORT_NORMALSMOOTH module
		' ======================================================================================
		Private Sub Import_NormalSmooth()

			' Local variables
			Dim strHeader As String = ""
			' The normal table holds three blocks of PoligonsCount entries: face normals, then
			' Edge0 vertex normals, then Edge1 vertex normals. An NS row k writes to slots k, k +
			' PoligonsCount and k + 2·PoligonsCount.
			Dim LastPoligon As Integer
			Dim LastNormal As Long

			' For example, with 10 polygons LastPoligon is 9, and the third NS row (LastNormal 2)
			' writes slots 2, 12 and 22.
			LastPoligon = (Me.PoligonsCount - 1)
			LastNormal = -1

			' Ricerca una variabile
			Call GetRowFile(strHeader)
			Do While Tag_CheckClose("NORMALSMOOTH", strHeader)
				Select Case CType(GetImportValue(strHeader, N3DImportValue.N3DHeader), String)
					Case "NS"	' Header
						' Rows are numbered from 0. The number of NS rows must not exceed
						' PoligonsCount, or a row's writes spill into the next block.
						LastNormal += 1

						' Normali delle facce
						With Me.m_N3DNormalsSmoothNative(LastNormal) ' Legge direttamente il valore nella tabella
							.X = CType(GetImportValue(strHeader, N3DImportValue.N3DNumericSingle), Single)
							.Y = CType(GetImportValue(strHeader, N3DImportValue.N3DNumericSingle), Single)
							.Z = CType(GetImportValue(strHeader, N3DImportValue.N3DNumericSingle), Single)
						End With

						' Normali dei vertici Edge0
						With Me.m_N3DNormalsSmoothNative(LastPoligon + 1 + LastNormal) ' Legge direttamente il valore nella tabella
							.X = CType(GetImportValue(strHeader, N3DImportValue.N3DNumericSingle), Single)
							.Y = CType(GetImportValue(strHeader, N3DImportValue.N3DNumericSingle), Single)
							.Z = CType(GetImportValue(strHeader, N3DImportValue.N3DNumericSingle), Single)
						End With

						' Normali dei vertici Edge1
						With Me.m_N3DNormalsSmoothNative(2 * (LastPoligon + 1) + LastNormal) ' Legge direttamente il valore nella tabella
							.X = CType(GetImportValue(strHeader, N3DImportValue.N3DNumericSingle), Single)
							.Y = CType(GetImportValue(strHeader, N3DImportValue.N3DNumericSingle), Single)
							.Z = CType(GetImportValue(strHeader, N3DImportValue.N3DNumericSingle), Single)
						End With

				End Select
				If GetRowFile(strHeader) Then
					Exit Do
				End If
			Loop

		End Sub


	End Class
End Namespace
