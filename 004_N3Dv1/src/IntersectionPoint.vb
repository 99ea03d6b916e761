Imports Microsoft.VisualBasic

''' <summary>
''' This structure, represents an intersection point info, of the ray in the scene
''' </summary>
''' <remarks></remarks>
Public Structure IntersectionPoint
  ''' <summary>
  ''' The distance, from the eye, to the intersection point
  ''' </summary>
  ''' <remarks></remarks>
  Public Distance As Single
  ''' <summary>
  ''' When there are two or more tringles that share some edge, when extracting the intersectrion point, generally
  ''' many points are detected as "intersections", tipically, each triangle has an associated intersection, this is not what 
  ''' most of users expect. We expect be a "single" intersection, not "multiple", so that it is necessary to mark, how many intersections
  ''' have been detected in "this" intersection points.
  ''' </summary>
  ''' <remarks></remarks>
  Public IntersectionCount As Integer
  ''' <summary>
  ''' The Coordenates of the intersection point
  ''' </summary>
  ''' <remarks></remarks>
  Public P As Point3D
  ''' <summary>
  ''' The normal of the intersected plane
  ''' </summary>
  ''' <remarks></remarks>
  Public N As Point3D
  ''' <summary>
  ''' The instance which contains the intersected plane
  ''' </summary>
  ''' <remarks></remarks>
  Public Instance As N3DInstance.BaseInstance
End Structure
