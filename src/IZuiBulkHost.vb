''' <summary>Component that supports bulk Hide/Show of optional ZUI parameters.</summary>
Friend Interface IZuiBulkHost
  ''' <summary>
  ''' Both Can checks run on every hover-button layout, so keep them cheap.
  ''' </summary>
  Function CanHideUnusedZui() As Boolean
  Function CanShowMoreZui() As Boolean
  Sub HideUnusedZui()
  Sub ShowAllZui()
End Interface
