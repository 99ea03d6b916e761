' Defines the abstract shape node, design-time helpers that show and pick shapes in property
' grids, and two concrete shapes. BaseShape registers itself as its own "Shape" output connection.
' It keeps native and 2D bounding boxes and a use count, and leaves drawing, ray intersection,
' precalculation and translation to subclasses; Center combines the native bounds with the
' subclass's Translate. Camera builds a fixed outline of paths and answers every ray with the same
' far distance. ImportCompatibility reads an older row-based text format into a mesh whenever its
' FileName changes to a file not yet loaded.
Imports System.IO
Imports System.ComponentModel
Imports System.ComponentModel.Design
Imports System.Windows.Forms.Design
Imports System.Drawing.Design


Namespace N3DShape
	''' <summary>
	''' The attributes tie the class to the "N3Dv1.N3DXML.Shape" file schema and to the
	''' ShapeConverter and ShapeEditor classes below, which property grids then use for properties
	''' of this type.
	''' </summary>
	<N3DXML.FileSchema("N3Dv1.N3DXML.Shape")> _
		<TypeConverter(GetType(ShapeConverter))> _
		<Editor(GetType(ShapeEditor), GetType(UITypeEditor))> _
		Public MustInherit Class BaseShape
		Inherits N3DNode.BaseNode

		''' <summary>
		''' Use count raised by AddInstance and lowered by Dispose; only a Dispose call that finds
		''' it at 1 or less releases the instance and material references.
		''' </summary>
		Protected m_InstanceCount As Integer = 0
#Region " Starting Definition "
		Public Enum IntersectTest
			ITestScreen = 1
			ITestReflection = 2
			ITestRefraction = 3
		End Enum
#End Region

#Region " Internal (Shared) Variables Declaration "
		''' <summary>
		''' Bounds in the shape's own coordinates, which Center reads; Clear resets both boxes to
		''' BoundingBox.Default.
		''' </summary>
		Protected m_BoundNative As BoundingBox
		Protected m_Bound2D As BoundingBox
		Protected m_bFinishComputed As Boolean
#End Region

#Region " Shared Varibles Declaration "
		Protected m_objInstance As N3DInstance.BaseInstance
		Protected m_objMaterial As N3DMaterial.BaseMaterial
		Protected m_CameraRender As N3DInstance.Camera
#End Region

#Region " Methods To Override "
		Public MustOverride Sub WireFrame(ByRef objInstance As N3DInstance.BaseInstance, ByRef objCamera As N3DInstance.BaseCamera, ByRef objViewPort As ViewPort, Optional ByRef GP As System.Drawing.Drawing2D.GraphicsPath = Nothing)
		Public MustOverride Sub Gouraud(ByRef objInstance As N3DInstance.BaseInstance, ByRef objCamera As N3DInstance.BaseCamera, ByRef objViewPort As ViewPort, ByRef colLights() As N3DInstance.Light)
		Public MustOverride Sub Phong(ByRef objInstance As N3DInstance.BaseInstance, ByRef objCamera As N3DInstance.BaseCamera, ByRef objViewPort As ViewPort, ByRef colLights() As N3DInstance.Light)
		Public MustOverride Sub FinishCompute()
		Public MustOverride Function Get_IntersectRay(ByVal objInstance As N3DInstance.BaseInstance, ByVal v_RTRay As Ray, ByVal RTParameters As Scene.RT_Parameters) As IntersectionPoint
		Public MustOverride Function GetPrecalcInstance(ByVal v_Instance As N3DInstance.BaseInstance, ByVal v_Shape As BaseShape) As N3DPrecalc.BasePrecalc
		Public MustOverride Sub Translate(ByVal ShiftValue As Point3D)
#End Region

#Region " Public Constructor "
		Public Sub New()
			modNow3D.Initialize()
			Initialize()
		End Sub
#End Region

#Region " Private Procedures "
		Private Sub Initialize()
			Try
				m_Name = "Shape"
				m_bFinishComputed = False
				' Removing first lets the Add below register a fresh "Shape" connection under that
				' key, whatever the base node had put there; the connection's value is this shape
				' itself.
				m_colOutConnection.Remove("Shape")
				Dim objShape As New N3DNode.N3DConnection.BaseShape(Me)
				objShape.SetValue(Me)
				m_colOutConnection.Add(objShape, "Shape")
				' Clear is overridable, so this call from the base constructor reaches a derived
				' override before the derived constructor body has run.
				Clear()
			Catch ex As Exception
				Throw New N3DException.Exception(ex)
			End Try
		End Sub
		''' <summary>
		''' Shadows hides any Clear of the base node, and Overridable lets subclasses such as Camera
		''' rebuild their own data after this reset.
		''' </summary>
		Public Overridable Shadows Sub Clear()
			Try
				m_BoundNative = BoundingBox.Default
				m_Bound2D = BoundingBox.Default
				m_objInstance = Nothing
				m_objMaterial = Nothing
			Catch ex As Exception
				Throw New N3DException.Exception(ex)
			End Try
		End Sub
#End Region

		''' <summary>
		''' Example: after three AddInstance calls the count is 3; the first two Dispose calls only
		''' lower it to 1, and the third drops the instance and material references.
		''' </summary>
		Protected Overridable Overloads Sub Dispose(ByVal disposing As Boolean)
			If m_InstanceCount > 1 Then
				m_InstanceCount -= 1
				Exit Sub
			End If
			If Not (Me.m_Disposed) Then
				m_objInstance = Nothing
				m_objMaterial = Nothing
			End If
			' Set even when already True, so later calls with the count at 1 or less change
			' nothing.
			m_Disposed = True
		End Sub

#Region " Shared Methods "
#Region " Selection Function "
		''' <summary>
		''' Returns whatever the shared g_ShapeHitTest helper computes for screen point X, Y with
		''' the given instance and camera; Camera keeps this behaviour.
		''' </summary>
		Public Overridable Function HitTest(ByVal X As Integer, ByVal Y As Integer, ByRef objInstance As N3DInstance.BaseInstance, ByRef objCamera As N3DInstance.BaseCamera) As Single
			Return g_ShapeHitTest.HitTest(X, Y, objInstance, objCamera)
		End Function
#End Region


#Region " Event Fire "
		Public Event ShapeUpdated(ByVal sender As Object)
		''' <summary>
		''' Subclasses call this to raise ShapeUpdated with this shape as sender.
		''' </summary>
		Protected Sub Fire_UpdateEvent()
			RaiseEvent ShapeUpdated(Me)
		End Sub
#End Region

#End Region

#Region " Shared Property "
		Friend ReadOnly Property BoundNative() As BoundingBox
			Get
				Return m_BoundNative
			End Get
		End Property
		Public ReadOnly Property Bound2D() As BoundingBox
			Get
				Return m_Bound2D
			End Get
		End Property
		Friend ReadOnly Property FinishComputed() As Boolean
			Get
				Return m_bFinishComputed
			End Get
		End Property
#End Region

#Region " Public Function "
		Public Sub Center()
			' Each axis shift is the negated midpoint of the native bounds: XMin -2 and XMax 6
			' give a midpoint of 2 and a shift of -2, which moves the box centre to the origin.
			Dim CenterPoint As New Point3D(-(m_BoundNative.XMin + (m_BoundNative.XMax - m_BoundNative.XMin) / 2), -(m_BoundNative.YMin + (m_BoundNative.YMax - m_BoundNative.YMin) / 2), -(m_BoundNative.ZMin + (m_BoundNative.ZMax - m_BoundNative.ZMin) / 2))
			Translate(CenterPoint)
		End Sub
#End Region

#Region " Instance Management "
		''' <summary>
		''' The returned value is the count after incrementing, so the first caller gets 1.
		''' </summary>
		Friend Overridable Function AddInstance() As Integer
			m_InstanceCount += 1
			Return m_InstanceCount
		End Function

#End Region

#Region "  N3DFile Procedures "
		''' <summary>
		''' Describes the shape file type as a root "N3Dv1.N3DXML.Shape" schema with the general
		''' N3DXML schema nested inside, bound to the BaseShape class name.
		''' </summary>
		Public Overrides Function SetFileTypeSchema() As N3DXML.N3DFileType
			Dim root As New N3DXML.N3DSchemaType("N3Dv1.N3DXML.Shape", "Schemas/N3Dv1.N3DXML.Shape.xsd", Nothing)
			root.InnerSchemas = New List(Of N3DXML.N3DSchemaType)
			With root.InnerSchemas
				.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DXML", "Schemas/N3Dv1.N3DXML.xsd", Nothing))
			End With
			SetFileTypeSchema = New N3DXML.N3DFileType(root, "N3Dv1.N3DShape.BaseShape")
		End Function
		''' <summary>
		''' Appends one schema tree per call; its inner list names the element, node and connection
		''' schemas that the BaseShape schema builds on.
		''' </summary>
		Public Overrides Sub SetSchemas(ByVal Schemas As System.Collections.Generic.List(Of N3DXML.N3DSchemaType))
			Dim root As New N3DXML.N3DSchemaType("N3Dv1.N3DShape.BaseShape", "Schemas/N3Dv1.N3DShape.BaseShape.v1.0.xsd", Nothing)
			root.InnerSchemas = New List(Of N3DXML.N3DSchemaType)
			With root.InnerSchemas
				.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DElement", "Schemas/N3Dv1.N3DElement.xsd", Nothing))
				.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DNode.BaseNode", "Schemas/N3Dv1.N3DNode.BaseNode.v1.0.xsd", Nothing))
				.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DNode.Connection.Shape", "Schemas/N3Dv1.N3DNode.Connection.Shape.v1.0.xsd", Nothing))
				.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DNode.Connections", "Schemas/N3Dv1.N3DNode.Connections.v1.0.xsd", Nothing))
			End With
			Schemas.Add(root)
		End Sub
		Protected Overrides Sub SetWriterMainTag(ByVal v_MainElementTag As String, ByVal v_MainElementPrefix As String, ByVal v_MainElementNS As String, ByVal v_XSITypeValue As String, ByVal v_XSITypePrefix As String, ByVal v_MainElementWriteClass As Boolean)
			' A non-empty namespace passes all six values through unchanged; an empty one replaces
			' them all with the fixed n3dnode/bn element and an xsi type of nt:n3dshape.
			If v_MainElementNS <> "" Then
				MyBase.SetWriterMainTag(v_MainElementTag, v_MainElementPrefix, v_MainElementNS, v_XSITypeValue, v_XSITypePrefix, v_MainElementWriteClass)
			Else
				MyBase.SetWriterMainTag("n3dnode", "bn", "N3Dv1.N3DNode.BaseNode", "nt:n3dshape", "nt", True)
			End If
		End Sub
		''' <summary>
		''' Uses the base node loader, always passing True as its second argument.
		''' </summary>
		Public Overloads Function Load(ByVal v_FileName As String) As BaseShape
			Return MyBase.Load(v_FileName, True)
		End Function
#End Region

	End Class
	''' <summary>
	''' Gives property grids a text form for shapes: the shape's Name for a BaseShape value,
	''' "(none)" for any other value, including Nothing, since TypeOf Nothing is False.
	''' </summary>
	Friend Class ShapeConverter
		Inherits TypeConverter
		Public Overrides Function ConvertTo(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal culture As System.Globalization.CultureInfo, ByVal value As Object, ByVal destinationType As System.Type) As Object
			If destinationType Is GetType(String) Then
				If TypeOf (value) Is BaseShape Then
					Dim M As BaseShape = CType(value, BaseShape)
					If M Is Nothing Then
						Return "(none)"
					Else
						Return M.Name
					End If
				Else
					Return "(none)"
				End If
			End If
			Return MyBase.ConvertTo(context, culture, value, destinationType)
		End Function
		Public Overrides Function CanConvertTo(ByVal context As ITypeDescriptorContext, ByVal destinationType As System.Type) As Boolean
			' Only the base rules decide which destination types are offered; the string case
			' above is still handled if asked for.
			Return MyBase.CanConvertTo(context, destinationType)
		End Function
	End Class
	''' <summary>
	''' Lets a property grid choose a shape through a modal N3DElementDialog restricted to BaseShape
	''' types.
	''' </summary>
	Public Class ShapeEditor
		Inherits System.Drawing.Design.UITypeEditor

		Public Overrides Function GetEditStyle(ByVal context As System.ComponentModel.ITypeDescriptorContext) As System.Drawing.Design.UITypeEditorEditStyle
			Return UITypeEditorEditStyle.Modal
		End Function
		Public Overrides Function EditValue(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal provider As System.IServiceProvider, ByVal value As Object) As Object
			Dim editorService As System.Windows.Forms.Design.IWindowsFormsEditorService = CType(provider.GetService(GetType(System.Windows.Forms.Design.IWindowsFormsEditorService)), System.Windows.Forms.Design.IWindowsFormsEditorService)

			' The service is only tested for presence and the dialog is shown directly; without a
			' service the value comes back unchanged.
			If editorService IsNot Nothing Then
				' Display the form as a modal dialog box.
				Dim EditorDialog As New N3DElementDialog("Shape", GetType(BaseShape), GetType(BaseShape), Nothing, False)
				' The shape chosen becomes the new value; after Cancel ReturnElement is Nothing and
				' the value is kept.
				EditorDialog.ShowDialog()
				Dim editedValue As BaseShape = EditorDialog.ReturnElement
				Return If(editedValue, value)
			End If
			Return value
		End Function
	End Class

#Region " Predefined Shapes "

#Region " Camera "
	''' <summary>
	''' Display figure made only of paths: an eight-vertex box, a quad behind it and an eleven-point
	''' outline above it, all in one colour, with a sphere primitive shared for scan-line drawing
	''' and hit testing.
	''' </summary>
	Public Class Camera
		Inherits Path
		''' <summary>
		''' Every camera vertex coordinate is a fraction or multiple of this size.
		''' </summary>
		Const cstStartDimension As Integer = 2000
		Const cstResPrimitives As Integer = 100

#Region " Public Constructor "
		Public Sub New()
			modNow3D.Initialize()
			Initialize()
		End Sub
#End Region

#Region " Private Procedures "
		Private Sub Initialize()
			Try
				CameraCompute()
				' Initialize Shape Components
				ShapeScanLine = New Primitive.Sphere(32)
				' Hit tests use the very sphere object that scan-line drawing uses.
				ShapeHitTest = ShapeScanLine
			Catch ex As Exception
				Throw New N3DException.Exception(ex)
			End Try
		End Sub
		Public Overrides Sub Clear()
			Try
				' The base reset runs before the rebuild because CameraCompute's paths refer to
				' vertices by fixed indices counted from 0.
				MyBase.Clear()
				Initialize()
			Catch ex As Exception
				Throw New N3DException.Exception(ex)
			End Try
		End Sub
		''' <summary>
		''' With a start dimension of 2000, BaseX is about 444.4, BaseY about 888.9 and BaseZ about
		''' 1333.3; paths use absolute vertex indices 0 to 22, so the vertex list must be empty when
		''' this starts.
		''' </summary>
		Private Sub CameraCompute()
			Dim BaseX, BaseY, BaseZ As Single
			BaseX = cstStartDimension / 4.5
			BaseY = cstStartDimension / 2.25
			BaseZ = cstStartDimension / 1.5000000#

			' Vertices 0-3 form the face at +BaseZ and 4-7 the face at -BaseZ; the six paths below
			' join them into the box's faces.
			Add_PathVertex(-BaseX, -BaseY, BaseZ)
			Add_PathVertex(BaseX, -BaseY, BaseZ)
			Add_PathVertex(BaseX, BaseY, BaseZ)
			Add_PathVertex(-BaseX, BaseY, BaseZ)
			Add_PathVertex(-BaseX, -BaseY, -BaseZ)
			Add_PathVertex(BaseX, -BaseY, -BaseZ)
			Add_PathVertex(BaseX, BaseY, -BaseZ)
			Add_PathVertex(-BaseX, BaseY, -BaseZ)
			Add_Path(RGB(30, 90, 180), New Integer() {0, 1, 2, 3})
			Add_Path(RGB(30, 90, 180), New Integer() {4, 5, 6, 7})
			Add_Path(RGB(30, 90, 180), New Integer() {1, 0, 4, 5})
			Add_Path(RGB(30, 90, 180), New Integer() {7, 3, 2, 6})
			Add_Path(RGB(30, 90, 180), New Integer() {1, 5, 6, 2})
			Add_Path(RGB(30, 90, 180), New Integer() {4, 0, 3, 7})

			' Vertices 8-11 lie in the X = 0 plane behind the box, widening from about ±296 at z =
			' -BaseZ to about ±593 at z = -2·BaseZ.
			Add_PathVertex(0, -BaseY / 3, -BaseZ)
			Add_PathVertex(0, -BaseY * (2 / 3), -BaseZ * 2)
			Add_PathVertex(0, BaseY * (2 / 3), -BaseZ * 2)
			Add_PathVertex(0, BaseY / 3, -BaseZ)
			Add_Path(RGB(30, 90, 180), New Integer() {8, 9, 10, 11})

			' Vertices 12-22 trace an outline in the X = 0 plane above the box, reaching y =
			' 2.5·BaseY (about 2222) and running from z = -BaseZ to about 1778 before returning to
			' the box's top edge at +BaseZ.
			Add_PathVertex(0, BaseY, -BaseZ)
			Add_PathVertex(0, BaseY + BaseY / 2, -BaseZ - BaseY / 2)
			Add_PathVertex(0, BaseY + BaseY / 2 + BaseY / 2, -BaseZ - BaseY / 2)
			Add_PathVertex(0, BaseY + BaseY / 2 + BaseY / 2 + BaseY / 2, -BaseZ)
			Add_PathVertex(0, BaseY + BaseY / 2 + BaseY / 2 + BaseY / 2, -BaseZ + BaseY)
			Add_PathVertex(0, BaseY + BaseY / 2 + BaseY / 2, 0)
			Add_PathVertex(0, BaseY + BaseY / 2 + BaseY / 2 + BaseY / 2, BaseY / 2)
			Add_PathVertex(0, BaseY + BaseY / 2 + BaseY / 2 + BaseY / 2, BaseY + BaseY / 2)
			Add_PathVertex(0, BaseY + BaseY / 2 + BaseY / 2, BaseZ + BaseY / 2)
			Add_PathVertex(0, BaseY + BaseY / 2, BaseZ + BaseY / 2)
			Add_PathVertex(0, BaseY, BaseZ)
			Add_Path(RGB(30, 90, 180), New Integer() {12, 13, 14, 15, 16, 17, 18, 19, 20, 21, 22})
		End Sub
#End Region

#Region " Compute Settings "
		Public Overrides Sub FinishCompute()
			MyBase.FinishCompute()
		End Sub
#End Region

		Public Overrides Sub Gouraud(ByRef objInstance As N3DInstance.BaseInstance, ByRef objCamera As N3DInstance.BaseCamera, ByRef objViewPort As ViewPort, ByRef colLights() As N3DInstance.Light)
		End Sub
		Public Overrides Sub Phong(ByRef objInstance As N3DInstance.BaseInstance, ByRef objCamera As N3DInstance.BaseCamera, ByRef objViewPort As ViewPort, ByRef colLights() As N3DInstance.Light)
		End Sub

		Public Overrides Function HitTest(ByVal X As Integer, ByVal Y As Integer, ByRef objInstance As N3DInstance.BaseInstance, ByRef objCamera As N3DInstance.BaseCamera) As Single
			Return MyBase.HitTest(X, Y, objInstance, objCamera)
		End Function

		Public Overrides Sub WireFrame(ByRef objInstance As N3DInstance.BaseInstance, ByRef objCamera As N3DInstance.BaseCamera, ByRef objViewPort As ViewPort, Optional ByRef GP As System.Drawing.Drawing2D.GraphicsPath = Nothing)
			MyBase.WireFrame(objInstance, objCamera, objViewPort, GP)
		End Sub

#Region " Ray Tracing Shape Intersection "
		Protected Overrides Function Get_ShapeIntersectRay(ByVal objInstance As N3DInstance.BaseInstance, ByVal v_RTRay As Ray, ByVal RTParameters As Scene.RT_Parameters) As IntersectionPoint
			' Every ray gets the same result: Distance set to 1.0E+14 and every other member left
			' at its default.
			Return New IntersectionPoint With {.Distance = 1.0E+14F}
		End Function
		Protected Overrides Function Get_ShapePrecalcInstance(ByVal v_Instance As N3DInstance.BaseInstance) As N3DPrecalc.BasePrecalc
			' No precalculated data exists for the camera figure; callers receive Nothing.
			Return Nothing
		End Function
#End Region
	End Class
#End Region

#Region " Obsoleted Objects "
	''' <summary>
	''' Mesh filled from the older row-based text format; assigning FileName triggers the load, and
	''' the file name is kept as a relative path in the XML attributes.
	''' </summary>
	Public Class ImportCompatibility
		Inherits Mesh
		Private m_Compatibily_SaveAgain As Boolean
		Private m_FileNow3DExtendVersion As Integer
		Private m_FileNow3DVersion As Integer
		Private m_strFileName As String
		''' <summary>
		''' Name of the file whose contents are currently in the mesh; FileName compares against it
		''' to skip reloading the same file.
		''' </summary>
		Private m_strFileLoaded As String

#Region " Public Override Function (FileName - Get/Set) "
		Public Sub New()

		End Sub
		Public Sub New(ByVal sFileName As String)
			Me.FileName = sFileName
		End Sub
#End Region
#Region " Shared Property "
		<Editor(GetType(AttributeEditors.FileNameEditorNO2), GetType(UITypeEditor))> _
		Public Property FileName() As String
			Get
				Return m_strFileName
			End Get
			Set(ByVal Value As String)
				' Only a name different from the last loaded file triggers a load; if the load
				' throws, the assignment below is skipped and FileName keeps its old value.
				If Value <> m_strFileLoaded Then
					Load_File(Value)
				End If
				m_strFileName = Value
			End Set
		End Property
#End Region

#Region " Load File "
		Private Sub Load_File(ByVal strFileName As String)
			Dim strRow As String = ""
			Dim FoundKeyWord As Boolean
			Dim lngReturnCode As Integer
			Dim lngReturnCodeAll As Integer
			Try
				' Clear runs first, so an empty name or a failed load still leaves the mesh
				' emptied.
				Clear()
				GC.Collect()
				If strFileName = "" Then
					m_strFileLoaded = ""
					Exit Sub
				End If
				lngReturnCodeAll = 0
				FoundKeyWord = True
				LoadFile(strFileName)
				' Rows are read one at a time until the tag test ends the scan; the row that stops
				' it stays in strRow for the check below.
				Do
					GetRowFile(strRow)
				Loop Until (Not Tag_CheckOpen("CAMERA", strRow) Or _
					Not Tag_CheckOpen("LIGHT", strRow) Or _
					Not Tag_CheckOpen("MATERIAL", strRow) Or _
					Not Tag_CheckOpen("OBJECT", strRow) Or _
					Not Tag_CheckOpen("CAMERAS", strRow) Or _
					Not Tag_CheckOpen("LIGHTS", strRow) Or _
					Not Tag_CheckOpen("MATERIALS", strRow) Or _
					Not Tag_CheckOpen("OBJECTS", strRow))
				' Tag_CheckOpen is False at the end of the file, so the last row is compared itself:
				' a file that ends without a section name is refused.
				If strRow <> "<CAMERA>" And strRow <> "<LIGHT>" And _
					strRow <> "<MATERIAL>" And strRow <> "<OBJECT>" And _
					strRow <> "<CAMERAS>" And strRow <> "<LIGHTS>" And _
					strRow <> "<MATERIALS>" And strRow <> "<OBJECTS>" Then
					' The file is closed here and again by the Finally block; the general handler
					' below rewraps this error as an N3DException.
					CloseFile()
					Throw New System.Exception("File format error!")
				End If
				' Only an <OBJECTS> row starts importing; rows of the other sections are stepped
				' over one by one, and a True result from GetRowFile ends the walk.
				Do While Not EofFile()
					Select Case strRow
						Case "<OBJECTS>"
							lngReturnCode = ImportObjects()
							' Keeps the first non-zero code: codes -2 then 0 leave
							' lngReturnCodeAll at -2.
							If lngReturnCode <> 0 And lngReturnCodeAll = 0 Then lngReturnCodeAll = lngReturnCode
					End Select
					If GetRowFile(strRow) Then Exit Do
				Loop
				' Both names are recorded only after the whole file has been walked; on an
				' exception they keep their previous values.
				m_strFileName = strFileName
				m_strFileLoaded = strFileName
			Catch FNFEx As FileNotFoundException
				Throw New System.Exception("File not Found Exception! (" & FNFEx.Message & ")", FNFEx)
			Catch ex As Exception
				Throw New N3DException.Exception(ex)
			Finally
				' Finally also runs on the early Exit Sub for an empty name, so CloseFile is
				' called on every path out.
				CloseFile()
			End Try
		End Sub
#End Region
#Region " Import Processing "
		''' <summary>
		''' Scans the OBJECTS section until its closing tag and hands the first &lt;OBJECT&gt; row
		''' to ImportObject; returns that call's code when non-zero, otherwise 0.
		''' </summary>
		Private Function ImportObjects() As Integer
			Dim strRowCheck As String = ""
			Dim lngReturnCode As Integer
			Dim strTag As String

			GetRowFile(strRowCheck)
			Do While Tag_CheckClose("OBJECTS", strRowCheck)
				strTag = GetImportValue(strRowCheck, N3DImportValue.N3DHeader)
				Select Case strTag
					Case "<OBJECT>"
						lngReturnCode = ImportObject()
						If lngReturnCode <> 0 Then
							ImportObjects = lngReturnCode
						End If
						' Leaves after the first <OBJECT> block, so later objects in the same
						' section are not read.
						Exit Do
				End Select
				If GetRowFile(strRowCheck) Then Exit Do
			Loop
		End Function
		Private Function ImportObject() As Integer
			Return Import()
		End Function
		''' <summary>
		''' Reads one OBJECT block section by section and returns 0, or -2 when
		''' m_Compatibily_SaveAgain is set at the end.
		''' </summary>
		Friend Function Import() As Integer
			Dim strRowCheck As String = ""
			Dim lngReturnCode As Integer
			Dim strTag As String

			m_Compatibily_SaveAgain = False
			lngReturnCode = 0
			m_FileNow3DExtendVersion = 1000000
			m_FileNow3DVersion = 0
			GetRowFile(strRowCheck)
			Do While Tag_CheckClose("OBJECT", strRowCheck)
				' Section rows are compared whole, not through GetImportValue, so a tag only
				' matches with nothing else on its row.
				strTag = strRowCheck
				Select Case strTag
					Case "<VERTEX>"
						Import_Vertex()
					Case "<POLIGON>"
						Import_Poligon()
						' FinishCompute runs right after the polygons so a following NORMALSMOOTH
						' section sees their final count.
						FinishCompute()
					Case "<NORMALSMOOTH>"
						Import_NormalSmooth()
				End Select
				' Leaving here skips the -2 check below, and the function returns 0.
				If GetRowFile(strRowCheck) Then Exit Function
			Loop
			If m_Compatibily_SaveAgain Then
				Import = -2
			End If
		End Function
		Private Sub Import_Vertex()
			Dim strRowCheck As String = ""
			Dim strTag As String
			GetRowFile(strRowCheck)
			Do While Tag_CheckClose("VERTEX", strRowCheck)
				strTag = GetImportValue(strRowCheck, N3DImportValue.N3DHeader)
				Select Case strTag
					Case "V"
						' VB evaluates arguments left to right, so the three reads take the row's
						' values in x, y, z order.
						Add_Vertex(GetImportValue(strRowCheck, N3DImportValue.N3DNumericSingle), GetImportValue(strRowCheck, N3DImportValue.N3DNumericSingle), GetImportValue(strRowCheck, N3DImportValue.N3DNumericSingle))
				End Select
				If GetRowFile(strRowCheck) Then Exit Do
			Loop
		End Sub
		Private Sub Import_Poligon()
			Dim strRowCheck As String = ""
			Dim strTag As String
			GetRowFile(strRowCheck)
			Do While Tag_CheckClose("POLIGON", strRowCheck)
				strTag = GetImportValue(strRowCheck, N3DImportValue.N3DHeader)
				Select Case strTag
					Case "P3"
						' "P3" rows add a triangle from three vertex indices, "P4" rows a
						' four-edge polygon from four; other row headers are ignored.
						Add_Poligon(GetImportValue(strRowCheck, N3DImportValue.N3DNumericLong), GetImportValue(strRowCheck, N3DImportValue.N3DNumericLong), GetImportValue(strRowCheck, N3DImportValue.N3DNumericLong))
					Case "P4"
						Add_Poligon4Edge(GetImportValue(strRowCheck, N3DImportValue.N3DNumericLong), GetImportValue(strRowCheck, N3DImportValue.N3DNumericLong), GetImportValue(strRowCheck, N3DImportValue.N3DNumericLong), GetImportValue(strRowCheck, N3DImportValue.N3DNumericLong))
				End Select
				If GetRowFile(strRowCheck) Then Exit Do
			Loop
		End Sub
		''' <summary>
		''' Each "NS" row carries three normals for one polygon; with N = PoligonsCount, row k fills
		''' slots k, N + k and 2N + k, so with N = 4 the third row (k = 2) fills 2, 6 and 10.
		''' </summary>
		Private Sub Import_NormalSmooth()
			Dim strRowCheck As String = ""
			Dim strTag As String
			Dim lngIndex As Integer
			Dim lngReadBatchFlatNormals As Integer
			' PoligonsCount is read once when the section starts, so the POLIGON section must come
			' before this one.
			lngReadBatchFlatNormals = PoligonsCount - 1
			lngIndex = -1

			GetRowFile(strRowCheck)
			Do While Tag_CheckClose("NORMALSMOOTH", strRowCheck)
				strTag = GetImportValue(strRowCheck, N3DImportValue.N3DHeader)
				Select Case strTag
					Case "NS"
						lngIndex += 1
						With m_N3DNormalsSmoothNative(lngIndex)
							.X = GetImportValue(strRowCheck, N3DImportValue.N3DNumericSingle)
							.Y = GetImportValue(strRowCheck, N3DImportValue.N3DNumericSingle)
							.Z = GetImportValue(strRowCheck, N3DImportValue.N3DNumericSingle)
						End With
						With m_N3DNormalsSmoothNative(lngReadBatchFlatNormals + 1 + lngIndex)
							.X = GetImportValue(strRowCheck, N3DImportValue.N3DNumericSingle)
							.Y = GetImportValue(strRowCheck, N3DImportValue.N3DNumericSingle)
							.Z = GetImportValue(strRowCheck, N3DImportValue.N3DNumericSingle)
						End With
						With m_N3DNormalsSmoothNative(2 * (lngReadBatchFlatNormals + 1) + lngIndex)
							.X = GetImportValue(strRowCheck, N3DImportValue.N3DNumericSingle)
							.Y = GetImportValue(strRowCheck, N3DImportValue.N3DNumericSingle)
							.Z = GetImportValue(strRowCheck, N3DImportValue.N3DNumericSingle)
						End With
				End Select
				If GetRowFile(strRowCheck) Then Exit Do
			Loop
		End Sub
#End Region
#Region "  N3DFile Procedures "
		''' <summary>
		''' Same layout as the BaseShape schemas, with the BaseShape schema added to the inner list.
		''' </summary>
		Public Overrides Sub SetSchemas(ByVal Schemas As System.Collections.Generic.List(Of N3DXML.N3DSchemaType))
			Dim root As New N3DXML.N3DSchemaType("N3Dv1.N3DShape.ImportCompatibility", "Schemas/N3Dv1.N3DShape.ImportCompatibility.v1.0.xsd", Nothing)
			root.InnerSchemas = New List(Of N3DXML.N3DSchemaType)
			With root.InnerSchemas
				.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DElement", "Schemas/N3Dv1.N3DElement.xsd", Nothing))
				.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DNode.BaseNode", "Schemas/N3Dv1.N3DNode.BaseNode.v1.0.xsd", Nothing))
				.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DNode.Connection.Shape", "Schemas/N3Dv1.N3DNode.Connection.Shape.v1.0.xsd", Nothing))
				.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DNode.Connections", "Schemas/N3Dv1.N3DNode.Connections.v1.0.xsd", Nothing))
				.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DShape.BaseShape", "Schemas/N3Dv1.N3DShape.BaseShape.v1.0.xsd", Nothing))
			End With
			Schemas.Add(root)
		End Sub
		Friend Overrides Sub WriteAttributes(ByRef Attributes As N3DXML.N3DXMLAttributes)
			MyBase.WriteAttributes(Attributes)
			' Stored relative to the folder of N3DXML.FilePath, so the document and the imported
			' file can be moved together.
			Attributes.Add(New N3DXML.N3DXMLAttribute("filename", Get_RelativePath(m_strFileName, System.IO.Path.GetDirectoryName(N3DXML.FilePath))))
		End Sub
		Friend Overrides Sub ReadAttributes(ByRef Attributes As N3DXML.N3DXMLAttributes)
			' Assigning FileName may reload and clear the mesh, so that happens before the base
			' attributes are applied.
			FileName = Get_AbsolutePath(Attributes.Read("filename", True), System.IO.Path.GetDirectoryName(N3DXML.FilePath))
			MyBase.ReadAttributes(Attributes)
		End Sub
#End Region

	End Class
#End Region

#End Region

End Namespace
