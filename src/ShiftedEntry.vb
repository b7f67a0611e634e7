Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types

''' <summary>Saved-geometry proximity key after translation alignment.</summary>
Friend Structure GeometryProximityKey
  ''' <summary>
  ''' Center and Diagonal give position and size for proximity matching; the ids and StableKey give
  ''' exact identity.
  ''' </summary>
  Public ObjectType As Integer
  Public Center As Rhino.Geometry.Point3d
  Public Diagonal As Double
  Public InstanceDefId As Guid
  Public ReferenceId As Guid
  Public StableKey As String
End Structure

''' <summary>Generic translation-aligned cached entry used by geometry-backed slot restore.</summary>
Friend Structure ShiftedEntry(Of TPayload)
  Public Key As GeometryProximityKey
  Public Payload As TPayload
End Structure

Friend Structure CurveSliderParamPayload
  Public Param As Double
  Public UserEdited As Boolean
  Public StartingParam As Double
End Structure

''' <summary>Cached slider data after geometry-backed slot restore and canonical camera alignment.</summary>
Friend Structure ShiftedSliderEntry
  Public Key As GeometryProximityKey
  Public Param As Double
  Public UserEdited As Boolean
End Structure

''' <summary>Cached text-tag data after geometry-backed slot restore and canonical camera alignment.</summary>
Friend Structure ShiftedTextEntry
  Public Location As Rhino.Geometry.Point3d
  Public HasPlane As Boolean
  ''' <summary>
  ''' HasPlane says whether these Z-axis components are set, since a default structure leaves all
  ''' three at zero.
  ''' </summary>
  Public PlaneZx As Double
  Public PlaneZy As Double
  Public PlaneZz As Double
  Public StableKey As String
  Public [Text] As String
  Public UserEdited As Boolean
End Structure

''' <summary>Persistable button slot geometry plus stable identity for GUID reconciliation.</summary>
Friend Structure ButtonToggleSlot
  Public Location As Rhino.Geometry.Point3d
  ''' <summary>
  ''' Check HasPlane and HasClickArea before using Plane or ClickArea. ClickArea is a reference, so
  ''' copies of this structure share one geometry.
  ''' </summary>
  Public Plane As Rhino.Geometry.Plane
  Public HasPlane As Boolean
  Public ClickArea As Rhino.Geometry.GeometryBase
  Public HasClickArea As Boolean
  Public Clickable As Boolean
  Public Label As String
  Public StableKey As String
End Structure

''' <summary>Cached button data after geometry-backed slot restore and canonical camera alignment.</summary>
Friend Structure ShiftedButtonEntry
  Public Location As Rhino.Geometry.Point3d
  Public HasPlane As Boolean
  Public PlaneZx As Double
  Public PlaneZy As Double
  Public PlaneZz As Double
  Public StableKey As String
  Public Value As Boolean
End Structure

''' <summary>Cached text-tag text payload.</summary>
Friend Structure TextTagTextPayload
  Public [Text] As String
  Public UserEdited As Boolean
End Structure

''' <summary>Cached text-tag geometry used for slot restore matching.</summary>
Friend Structure TextTagSlot
  Public Location As Rhino.Geometry.Point3d
  Public Plane As Rhino.Geometry.Plane
  Public HasPlane As Boolean
  Public StableKey As String
End Structure

''' <summary>Cached gumball geometry plus stable catalog identity and cached transform.</summary>
Friend Structure ShiftedGumballEntry
  Public Key As GeometryProximityKey
  ''' <summary>
  ''' GH_Transform is a class, so copying this structure shares the transform rather than cloning
  ''' it.
  ''' </summary>
  Public Xform As GH_Transform
End Structure
