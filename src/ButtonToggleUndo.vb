' Undo record for the toggle component's whole state: slot states, pressed slots, shifted entries,
' control mode and option flags. The constructor snapshots the owner. Undo and Redo share
' SwapState, which captures the current state, applies the stored snapshot and keeps the captured
' one. Each call therefore flips between the two states. The component is found again by instance
' GUID on every call, so the record keeps no reference to the object.
Imports System
Imports System.Collections.Generic
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Undo

Public Class ButtonToggleUndo
    Inherits GH_UndoAction

    Private ReadOnly _ownerId As Guid
    Private _states As List(Of Boolean)
    Private _pressed As List(Of Boolean)
    Private _preserve As Boolean
    Private _proximity As Boolean
    Private _saveShifted As Boolean
    Private _shifted As List(Of ShiftedButtonEntry)
    Private _mode As Integer
    Private _lockUnselected As Boolean
    Private _workWhenHidden As Boolean
    Private _clickWhenHovered As Boolean

    Public Sub New(ByVal owner As ButtonToggleComp)
        Me._ownerId = owner.InstanceGuid
        ' Lists are copied into new lists, so later edits to the component's lists do not change
        ' this snapshot.
        Me._states = New List(Of Boolean)(owner.States)
        Me._pressed = New List(Of Boolean)(owner.PressedSlots)
        Me._preserve = owner.PreserveChanges
        Me._proximity = owner.ProximityCache
        Me._saveShifted = owner.SaveShifted
        ' A missing shifted list is stored as an empty list, so SwapState never hands Nothing
        ' back.
        Me._shifted =
            If(owner.ShiftedEntries Is Nothing,
               New List(Of ShiftedButtonEntry)(),
               New List(Of ShiftedButtonEntry)(owner.ShiftedEntries))
        Me._mode = owner.ControlMode
        Me._lockUnselected = owner.LockUnselected
        Me._workWhenHidden = owner.WorkWhenHidden
        Me._clickWhenHovered = owner.ClickWhenHovered
    End Sub

    Protected Overrides Sub Internal_Undo(ByVal doc As GH_Document)
        Me.SwapState(doc)
    End Sub

    Protected Overrides Sub Internal_Redo(ByVal doc As GH_Document)
        Me.SwapState(doc)
    End Sub

    Private Sub SwapState(ByVal doc As GH_Document)
        Dim target As ButtonToggleComp = TryCast(doc.FindObject(Me._ownerId, True), ButtonToggleComp)
        ' If the component is no longer in the document, nothing changes and the snapshot stays as
        ' it was.
        If target Is Nothing Then Return

        ' The current state must be captured before SetStateFromUndo overwrites it; otherwise the
        ' next swap would have nothing to restore.
        Dim curStates As New List(Of Boolean)(target.States)
        Dim curPressed As New List(Of Boolean)(target.PressedSlots)
        Dim curPreserve As Boolean = target.PreserveChanges
        Dim curProximity As Boolean = target.ProximityCache
        Dim curSaveShifted As Boolean = target.SaveShifted
        Dim curShifted As List(Of ShiftedButtonEntry) =
            If(target.ShiftedEntries Is Nothing,
               New List(Of ShiftedButtonEntry)(),
               New List(Of ShiftedButtonEntry)(target.ShiftedEntries))
        Dim curMode As Integer = target.ControlMode
        Dim curLockUnselected As Boolean = target.LockUnselected
        Dim curWorkWhenHidden As Boolean = target.WorkWhenHidden
        Dim curClickWhenHovered As Boolean = target.ClickWhenHovered

        target.SetStateFromUndo(Me._states, Me._pressed, Me._preserve, Me._proximity, Me._saveShifted, Me._shifted, Me._mode, Me._lockUnselected, Me._workWhenHidden, Me._clickWhenHovered)

        ' Keeping the pre-swap state here is what lets the following Undo or Redo reverse this
        ' one.
        Me._states = curStates
        Me._pressed = curPressed
        Me._preserve = curPreserve
        Me._proximity = curProximity
        Me._saveShifted = curSaveShifted
        Me._shifted = curShifted
        Me._mode = curMode
        Me._lockUnselected = curLockUnselected
        Me._workWhenHidden = curWorkWhenHidden
        Me._clickWhenHovered = curClickWhenHovered
    End Sub

End Class
