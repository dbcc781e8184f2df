Imports System.Runtime.InteropServices

Namespace Broadcasting

  ''' <summary>
  ''' The interface that mediates between the BroadcastCenter
  ''' and objects that wish to receive broadcasts.
  ''' </summary>
  ''' <remarks>
  ''' If you want to implement a listener class, it's probably 
  ''' easier to subclass the <see cref="BroadcastListenerBase" /> than it is
  ''' to implement this interface.
  ''' </remarks>
  <InterfaceType(ComInterfaceType.InterfaceIsDual), Guid("290836E4-F590-4790-AF04-8B406FC14519"), ComVisible(True)> Public Interface IBroadcastListener

    ''' <summary>Receives a <see cref="BroadcastArgs" /> object from a <see cref="BroadcastCenter" />.</summary>
    ''' <param name="Sender">The BroadcastCenter sending the announcement.</param>
    ''' <param name="e">The BroadcastArgs being sent.</param>
    Sub OnBroadcastReceived(ByVal Sender As Object, ByVal e As BroadcastArgs)

  End Interface

End Namespace
