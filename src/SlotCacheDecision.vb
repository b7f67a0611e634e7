Friend Enum SlotCacheDecisionKind
  [Noop]
  IndexKeep
  RemapProximity
  Clear
End Enum

''' <summary>Cross-component slot cache decision after reading the Input tree.</summary>
Friend Structure SlotCacheDecision
  ''' <summary>
  ''' SlotMap is meaningful only for RemapProximity; check Kind before reading it.
  ''' </summary>
  Public Kind As SlotCacheDecisionKind
  ''' <summary>Populated when <see cref="Kind"/> is <see cref="SlotCacheDecisionKind.RemapProximity"/>;
  ''' maps old slot index to new slot index or -1.</summary>
  Public SlotMap As Integer()
  ''' <summary>True when the canvas input tree revision changed at the canvas application root.</summary>
  Public TreeChanged As Boolean
End Structure
