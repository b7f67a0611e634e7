' Shared helpers behind IZuiBulkHost implementations. They provide a wire check for parameters, a
' query and a removal pass over a component's inputs and outputs filtered by caller-supplied index
' predicates, a finishing refresh, and two context-menu entries. HideUnused only edits the
' parameter lists. Finish is the separate step that raises the parameters-changed event, expires
' the layout and recomputes the solution.
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Parameters

''' <summary>Shared optional-pin wire checks and bulk Hide/Show tree edits for ZUI components.</summary>
Friend NotInheritable Class ZuiBulkOps
  Private Sub New()
  End Sub

  ''' <summary>
  ''' True when <paramref name="p"/> should be hidden along with other wire-free optional ZUI slots.
  ''' </summary>
  Friend Shared Function ParamIsUnused(ByVal p As IGH_Param) As Boolean
    ' A parameter counts as unused only with no incoming sources and no recipients; Nothing is
    ' never unused, and a Nothing recipient list is treated as empty.
    If p Is Nothing Then Return False
    If p.SourceCount > 0 Then Return False
    If p.Recipients IsNot Nothing AndAlso p.Recipients.Count > 0 Then Return False
    Return True
  End Function

  ''' <summary>
  ''' Returns at the first removable unused slot. Without canRemoveIn no input qualifies, and
  ''' outputs are checked only when canRemoveOut is supplied.
  ''' </summary>
  Friend Shared Function CanHide(ByVal comp As IGH_Component,
                                 ByVal canRemoveIn As Func(Of Integer, Boolean),
                                 Optional ByVal canRemoveOut As Func(Of Integer, Boolean) = Nothing) As Boolean
    If comp Is Nothing OrElse comp.Params Is Nothing Then Return False

    For i As Integer = 0 To comp.Params.Input.Count - 1
      If canRemoveIn IsNot Nothing AndAlso canRemoveIn(i) AndAlso
         ParamIsUnused(comp.Params.Input(i)) Then
        Return True
      End If
    Next

    If canRemoveOut IsNot Nothing Then
      For j As Integer = 0 To comp.Params.Output.Count - 1
        If canRemoveOut(j) AndAlso ParamIsUnused(comp.Params.Output(j)) Then
          Return True
        End If
      Next
    End If

    Return False
  End Function

  Friend Shared Function HideUnused(ByVal comp As GH_Component,
                                    ByVal canRemoveIn As Func(Of Integer, Boolean),
                                    ByVal canRemoveOut As Func(Of Integer, Boolean),
                                    ByVal destroy As Func(Of GH_ParameterSide, Integer, Boolean)) As Boolean
    If comp Is Nothing OrElse comp.Params Is Nothing Then Return False

    Dim changed As Boolean = False

    If canRemoveIn IsNot Nothing Then
      ' Walks backwards so unregistering index i does not shift the indices still to be visited.
      ' The destroy callback receives the side and current index before removal, so per-slot state
      ' can be dropped; its return value is ignored.
      For i As Integer = comp.Params.Input.Count - 1 To 0 Step -1
        If canRemoveIn(i) AndAlso ParamIsUnused(comp.Params.Input(i)) Then
          If destroy IsNot Nothing Then destroy.Invoke(GH_ParameterSide.Input, i)
          Dim stale As IGH_Param = comp.Params.Input(i)
          stale.RemoveAllSources()
          comp.Params.UnregisterInputParameter(stale)
          changed = True
        End If
      Next
    End If

    If canRemoveOut IsNot Nothing Then
      For j As Integer = comp.Params.Output.Count - 1 To 0 Step -1
        If canRemoveOut(j) AndAlso ParamIsUnused(comp.Params.Output(j)) Then
          If destroy IsNot Nothing Then destroy.Invoke(GH_ParameterSide.Output, j)
          comp.Params.UnregisterOutputParameter(comp.Params.Output(j))
          changed = True
        End If
      Next
    End If

    Return changed
  End Function

  Friend Shared Sub Finish(ByVal comp As GH_Component)
    If comp Is Nothing Then Return
    If comp.Params IsNot Nothing Then comp.Params.OnParametersChanged()
    If comp.Attributes IsNot Nothing Then comp.Attributes.ExpireLayout()
    comp.ExpireSolution(True)
  End Sub

  ''' <summary>
  ''' Enabled states are sampled when the menu is built; the click handlers call the host later, at
  ''' click time.
  ''' </summary>
  Friend Shared Sub AppendMenu(ByVal menu As System.Windows.Forms.ToolStripDropDown, ByVal host As IZuiBulkHost)
    If menu Is Nothing OrElse host Is Nothing Then Return

    menu.Items.Add(New System.Windows.Forms.ToolStripSeparator())

    Dim hideItem = New System.Windows.Forms.ToolStripMenuItem("Hide unused parameters")
    hideItem.Enabled = host.CanHideUnusedZui()
    hideItem.ToolTipText = "Remove optional ZUI inputs and outputs that have no wires."
    AddHandler hideItem.Click, Sub()
                                 host.HideUnusedZui()
                               End Sub
    menu.Items.Add(hideItem)

    Dim showItem = New System.Windows.Forms.ToolStripMenuItem("Show more parameters")
    showItem.Enabled = host.CanShowMoreZui()
    showItem.ToolTipText = "Add every remaining optional ZUI input and output."
    AddHandler showItem.Click, Sub()
                                 host.ShowAllZui()
                               End Sub
    menu.Items.Add(showItem)
  End Sub

End Class
