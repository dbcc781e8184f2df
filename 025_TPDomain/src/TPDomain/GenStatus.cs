/*
 * SendStatus wraps a message in event args and raises GenStatEvent to every subscriber, doing
 * nothing when no handler is attached.
 */
using System;

namespace TPDomain
{
  public class GenStat_SetStatuEventArgs : EventArgs
  {
    public string Msg { get; private set; }
    public GenStat_SetStatuEventArgs(string inMsg)
    {
      Msg = inMsg;
    }
  }

  public class GenStatus
  {
    public event EventHandler<GenStat_SetStatuEventArgs> GenStatEvent;

    public void SendStatus(string inMsg)
    {
      if (GenStatEvent != null)
        GenStatEvent(this, new GenStat_SetStatuEventArgs(inMsg));
    }
  }
}
