' Records a snapshot of a CurveSliderComp's slider parameters, user-edit flags, option switches,
' shifted-slider entries and desired display values, so that one canvas edit can be undone and
' redone. The constructor captures the state as it is when the action is created. Undo and redo
' both run the same swap: it reads the component's current state, applies the stored snapshot,
' then keeps what it read as the new snapshot. Repeated undo and redo therefore flip between the
' same two states.
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Undo

Public Class CurveSliderUndo
  Inherits GH_UndoAction

  ''' <summary>
  ''' The component is looked up by this id in the document at each swap rather than held by
  ''' reference.
  ''' </summary>
  Private ReadOnly _ownerId As Guid
  Private _params As List(Of Double)
  Private _edited As List(Of Boolean)
  Private _preserve As Boolean
  Private _proximity As Boolean
  Private _saveShifted As Boolean
  Private _shifted As List(Of ShiftedSliderEntry)
  Private _real As Boolean
  Private _customDomain As Boolean
  Private _snapValues As Boolean
  Private _snappingTicks As Boolean
  Private _startingPosition As Boolean
  Private _lockUnselected As Boolean
  Private _preserveDisplayValue As Boolean
  Private _syncByValue As Boolean
  Private _syncLeader As Boolean
  Private _desired As List(Of Double)

  Public Sub New(owner As CurveSliderComp)
    Me._ownerId = owner.InstanceGuid
    Me._params = New List(Of Double)(owner.SliderParams)
    Me._edited = New List(Of Boolean)(owner.ParamUserEdited)
    Me._preserve = owner.PreserveChanges
    Me._proximity = owner.ProximityCache
    Me._saveShifted = owner.SaveShifted
    Me._shifted = CloneShiftedSliderListForUndo(owner.ShiftedSliderEntries)
    Me._real = owner.ShowRealValue
    Me._customDomain = owner.CustomDomain
    Me._snapValues = owner.SnapValues
    Me._snappingTicks = owner.SnappingTicks
    Me._startingPosition = owner.StartingPosition
    Me._lockUnselected = owner.LockUnselected
    Me._preserveDisplayValue = owner.PreserveDisplayValue
    Me._syncByValue = owner.SyncByValue
    Me._syncLeader = owner.SyncLeader
    Me._desired = CloneDesiredDisplayListForUndo(owner.DesiredDisplayValues)
  End Sub

  ''' <summary>
  ''' A null source becomes an empty list, so the snapshot never hands Nothing to SetStateFromUndo.
  ''' Otherwise a new list is made, so later additions or removals on the component's list do not
  ''' alter the stored one.
  ''' </summary>
  Private Shared Function CloneDesiredDisplayListForUndo(src As List(Of Double)) As List(Of Double)
    If src Is Nothing Then
      Return New List(Of Double)()
    End If
    Return New List(Of Double)(src)
  End Function

  Private Shared Function CloneShiftedSliderListForUndo(src As List(Of ShiftedSliderEntry)) As List(Of ShiftedSliderEntry)
    If src Is Nothing Then
      Return New List(Of ShiftedSliderEntry)()
    End If
    Return New List(Of ShiftedSliderEntry)(src)
  End Function

  Protected Overrides Sub Internal_Undo(doc As GH_Document)
    SwapState(doc)
  End Sub

  Protected Overrides Sub Internal_Redo(doc As GH_Document)
    SwapState(doc)
  End Sub

  ''' <summary>
  ''' The current state must be copied before SetStateFromUndo, which overwrites it. The stored
  ''' fields are replaced only afterward. For example, with snapshot A stored and the component at
  ''' B, undo applies A and stores B, and redo then applies B and stores A.
  ''' </summary>
  Private Sub SwapState(doc As GH_Document)
    ' If no CurveSliderComp has the stored id, the swap does nothing and the snapshot stays
    ' unchanged.
    Dim comp = TryCast(doc.FindObject(_ownerId, True), CurveSliderComp)
    If comp Is Nothing Then Return
    Dim curParams = New List(Of Double)(comp.SliderParams)
    Dim curEdited = New List(Of Boolean)(comp.ParamUserEdited)
    Dim curPreserve = comp.PreserveChanges
    Dim curProximity = comp.ProximityCache
    Dim curSaveShifted = comp.SaveShifted
    Dim curShifted = CloneShiftedSliderListForUndo(comp.ShiftedSliderEntries)
    Dim curReal = comp.ShowRealValue
    Dim curCustomDomain = comp.CustomDomain
    Dim curSnapValues As Boolean = comp.SnapValues
    Dim curSnappingTicks As Boolean = comp.SnappingTicks
    Dim curStartingPosition = comp.StartingPosition
    Dim curLockUnselected = comp.LockUnselected
    Dim curPreserveDisplayValue = comp.PreserveDisplayValue
    Dim curSyncByValue = comp.SyncByValue
    Dim curSyncLeader = comp.SyncLeader
    Dim curDesired = CloneDesiredDisplayListForUndo(comp.DesiredDisplayValues)
    ' The desired display values come before the two sync flags here, which differs from the field
    ' order.
    comp.SetStateFromUndo(_params, _edited, _preserve, _proximity, _saveShifted, _shifted,
                          _real, _customDomain, _snapValues, _snappingTicks, _startingPosition, _lockUnselected,
                          _preserveDisplayValue, _desired, _syncByValue, _syncLeader)
    _params = curParams
    _edited = curEdited
    _preserve = curPreserve
    _proximity = curProximity
    _saveShifted = curSaveShifted
    _shifted = curShifted
    _real = curReal
    _customDomain = curCustomDomain
    _snapValues = curSnapValues
    _snappingTicks = curSnappingTicks
    _startingPosition = curStartingPosition
    _lockUnselected = curLockUnselected
    _preserveDisplayValue = curPreserveDisplayValue
    _syncByValue = curSyncByValue
    _syncLeader = curSyncLeader
    _desired = curDesired
  End Sub

End Class
