Imports System.Design
Imports System.Drawing.Design
Imports N3Dv1.N3DEvent
Imports N3Dv1.N3DShape
Imports N3Dv1.N3DMaterial
Imports N3Dv1.N3DNode
Imports N3Dv1.N3DFlag
Imports N3Dv1.N3DException
Imports N3Dv1.N3DUndo
Imports N3Dv1.AttributeEditors

Namespace N3DInstance.N3DObject



End Namespace
