' Records the selection component's selection list and option flags as one undo step. The
' constructor takes a snapshot when the action is created. Undo and redo both swap that snapshot
' with the component's current state through SetSelectionFromUndo, so the same action can be
' undone and redone any number of times. If the component can no longer be found, nothing changes
' and the stored snapshot is kept.
Imports Grasshopper
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Undo

Public Class GeometrySelectUndo
  Inherits GH_UndoAction

  ''' <summary>
  ''' Only the GUID is stored, and the component is looked up again each time the step is applied.
  ''' </summary>
  Private ReadOnly _ownerId As Guid

  Private _selected As List(Of Boolean)
  Private _preserve As Boolean
  Private _proximity As Boolean
  Private _split As Boolean
  Private _nulls As Boolean
  Private _preselected As Boolean
  Private _lockUnselected As Boolean
  Private _saveShifted As Boolean
  Private _shiftedKeys As List(Of GeometryProximityKey)

  Public Sub New(owner As GeometrySelectComp)
    MyBase.New
    _ownerId = owner.InstanceGuid
    ' The list is copied, so later edits to the owner's list don't change the snapshot.
    _selected = New List(Of Boolean)(owner.Selected)
    _preserve = owner.PreserveChanges
    _proximity = owner.ProximityCache
    _saveShifted = owner.SaveShifted
    _shiftedKeys = CloneShiftedKeysForUndo(owner.ExportShiftedSelectionKeys())
    _split = owner.OutputSplitLists
    _nulls = owner.OutputNulls
    _preselected = owner.PreselectedIndices
    _lockUnselected = owner.LockUnselected
  End Sub

  Private Shared Function CloneShiftedKeysForUndo(src As List(Of GeometryProximityKey)) As List(Of GeometryProximityKey)
    ' Nothing becomes an empty list, so the restore step always receives a list.
    If src Is Nothing Then Return New List(Of GeometryProximityKey)()
    ' The list is new, but the keys in it are not cloned here.
    Return New List(Of GeometryProximityKey)(src)
  End Function

  Protected Overrides Sub Internal_Undo(doc As GH_Document)
    ' Undo swaps like redo, so the state it replaces is kept for the next redo.
    Internal_Redo(doc)
  End Sub

  Protected Overrides Sub Internal_Redo(doc As GH_Document)
    Dim o = TryCast(doc.FindObject(_ownerId, True), GeometrySelectComp)
    If o Is Nothing Then Return
    ' The current state is read before SetSelectionFromUndo overwrites it, and then replaces the
    ' stored values. For example, with A stored and B on the component, one call leaves A on the
    ' component and B stored, and the next call reverses that.
    Dim newSel = New List(Of Boolean)(o.Selected)
    Dim newPres = o.PreserveChanges
    Dim newProx = o.ProximityCache
    Dim newSaveShifted = o.SaveShifted
    Dim newKeys = CloneShiftedKeysForUndo(o.ExportShiftedSelectionKeys())
    Dim newPre = o.PreselectedIndices
    Dim newSplit = o.OutputSplitLists
    Dim newNulls = o.OutputNulls
    Dim newLock = o.LockUnselected
    o.SetSelectionFromUndo(_selected, _preserve, _proximity, _saveShifted, _shiftedKeys, _preselected, _split, _nulls, _lockUnselected)
    _selected = newSel
    _preserve = newPres
    _proximity = newProx
    _saveShifted = newSaveShifted
    _shiftedKeys = newKeys
    _preselected = newPre
    _split = newSplit
    _nulls = newNulls
    _lockUnselected = newLock
  End Sub

End Class
