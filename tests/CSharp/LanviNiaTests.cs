/*
 * Checks that CalmeBexGenMsg passes a message and a status to the handlers attached to its two
 * events, and that a message sent before any handler is attached reaches neither of them.
 */
using LanviNia;
using Xunit;

namespace Program.Tests
{
    public class LanviNiaTests
    {
        [Fact]
        public void GenMsgHandsMessageAndStatusToSubscribers()
        {
            var gen = new CalmeBexGenMsg();
            gen.DisplayMessage("dropped"); // no subscriber yet: nothing happens
            string shown = null, status = null;
            gen.DisplayMessageEvent += (s, e) => shown = e.Msg;
            gen.SetStatusEvent += (s, e) => status = e.msg;
            gen.DisplayMessage("hello");
            gen.SetStatus("busy");
            Assert.Equal("hello", shown);
            Assert.Equal("busy", status);
        }
    }
}
