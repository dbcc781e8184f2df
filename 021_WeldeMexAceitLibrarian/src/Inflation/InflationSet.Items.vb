Namespace Inflation
  ''' <summary>How an inflation set takes and tracks its items collection.</summary>
  Partial Public MustInherit Class InflationSet

    ''' <summary>Takes the set's own items collection and tracks it for modifications.</summary>
    Private Sub Initialize()
      mItems = GetItemCollection()
      mAggregatesTracker = New Util.Events.AggregatesTracker(Me, AddressOf OnModified, mItems)
    End Sub

  End Class
End Namespace
