Imports N3Dv1.N3DShape.Primitive
Imports N3Dv1.N3DUndo
Imports N3Dv1.AttributeEditors

Namespace N3DInstance.N3DObject


End Namespace
