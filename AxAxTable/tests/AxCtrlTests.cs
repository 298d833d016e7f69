/*
 * xUnit tests that raise AxCtrl's two events through AxCtrlEventMulticaster without any ActiveX
 * control behind it. They check that the sender is the AxCtrl itself, that arguments arrive as the
 * same references or equal strings, that removed handlers are not called, and that the property
 * getters throw.
 */
namespace AxAxTable.Tests {
    using System.Windows.Forms;
    using Xunit;

    public class AxCtrlTests
    {
        /// <summary>
        /// Empty implementations, enough for Assert.Same to compare references.
        /// </summary>
        private class Error : AxTable.IError
        {
        }

        private class Attribute : AxTable.IAttributeBase
        {
        }

        [Fact]
        public void ReportMessageReachesSubscriberWithAxCtrlAsSender()
        {
            AxCtrl ctrl = new AxCtrl();
            object sender = null;
            _ITableEvents_ReportMessageEvent received = null;
            ctrl.ReportMessage += (s, e) => { sender = s; received = e; };
            AxTable.IError error = new Error();

            // The multicaster raises the event on the given ctrl, so the handler captures ctrl as
            // sender.
            new AxCtrlEventMulticaster(ctrl).ReportMessage(error);

            Assert.Same(ctrl, sender);
            Assert.Same(error, received.pError);
        }

        [Fact]
        public void CommandExecutedReachesSubscriberWithArgumentsUnchanged()
        {
            AxCtrl ctrl = new AxCtrl();
            object sender = null;
            _ITableEvents_CommandExecutedEvent received = null;
            ctrl.CommandExecuted += (s, e) => { sender = s; received = e; };
            AxTable.IAttributeBase attribute = new Attribute();

            new AxCtrlEventMulticaster(ctrl).CommandExecuted("After", "Table", "Sort", attribute);

            Assert.Same(ctrl, sender);
            Assert.Equal("After", received.eventType);
            Assert.Equal("Table", received.commandClass);
            Assert.Equal("Sort", received.commandName);
            Assert.Same(attribute, received.pAttribute);
        }

        /// <summary>
        /// After both handlers are removed, raising either event must not throw and must leave the
        /// counter at 0.
        /// </summary>
        [Fact]
        public void RemovedHandlersGetNothing()
        {
            AxCtrl ctrl = new AxCtrl();
            int calls = 0;
            _ITableEvents_ReportMessageEventHandler onMessage = (s, e) => calls++;
            _ITableEvents_CommandExecutedEventHandler onCommand = (s, e) => calls++;
            ctrl.ReportMessage += onMessage;
            ctrl.CommandExecuted += onCommand;
            ctrl.ReportMessage -= onMessage;
            ctrl.CommandExecuted -= onCommand;

            AxCtrlEventMulticaster control = new AxCtrlEventMulticaster(ctrl);
            control.ReportMessage(new Error());
            control.CommandExecuted("After", "Table", "Sort", null);

            Assert.Equal(0, calls);
        }

        [Fact]
        public void PropertiesThrowWithNoControlAttached()
        {
            AxCtrl ctrl = new AxCtrl();

            // Nothing attaches a control to ctrl here, so both getters throw
            // InvalidActiveXStateException.
            Assert.Throws<AxHost.InvalidActiveXStateException>(() => ctrl.Window);
            Assert.Throws<AxHost.InvalidActiveXStateException>(() => ctrl.Table);
        }
    }
}
