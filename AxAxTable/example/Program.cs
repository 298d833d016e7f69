/*
 * Turns each command-line argument into one notification, pushes it through AxCtrlEventMulticaster
 * into an AxCtrl whose handlers print the event arguments, then reads the Window property. The
 * handlers are subscribed before the multicaster is built and fed, so every notification reaches
 * them. Parsing stops at the first unrecognised argument with exit code 1, after any earlier
 * notifications have already been printed; otherwise the exit code is 0.
 */
namespace AxAxTable.Example {
    using System;
    using System.Windows.Forms;

    /// <summary>
    /// Hosts an AxCtrl without showing it (Mono can't load the ActiveX control) and prints what
    /// its two events carry. Each command-line argument stands in for one notification of the
    /// control and is passed through AxCtrlEventMulticaster:
    ///   ReportMessage:text
    ///   CommandExecuted:eventType:commandClass:commandName
    /// </summary>
    public static class Program
    {
        /// <summary>
        /// Gives the IError a ToString, so the ReportMessage handler's "{1}" placeholder prints the
        /// argument's text.
        /// </summary>
        private class TextError : AxTable.IError
        {
            private readonly string text;

            public TextError(string text)
            {
                this.text = text;
            }

            public override string ToString()
            {
                return text;
            }
        }

        [STAThread]
        public static int Main(string[] args)
        {
            AxCtrl ctrl = new AxCtrl();
            ctrl.ReportMessage += (sender, e) =>
                Console.WriteLine("ReportMessage from {0}: {1}", sender.GetType().Name, e.pError);
            ctrl.CommandExecuted += (sender, e) =>
                Console.WriteLine("CommandExecuted from {0}: {1} {2} {3}, attribute {4}",
                    sender.GetType().Name, e.eventType, e.commandClass, e.commandName, e.pAttribute == null ? "none" : e.pAttribute.ToString());

            AxCtrlEventMulticaster control = new AxCtrlEventMulticaster(ctrl);
            foreach (string notification in args)
            {
                // Split always yields at least one element, so parts[0] exists even for an empty
                // argument; a message containing a colon splits into more than two parts and is
                // rejected.
                string[] parts = notification.Split(':');
                if (parts[0] == "ReportMessage" && parts.Length == 2)
                {
                    control.ReportMessage(new TextError(parts[1]));
                }
                else if (parts[0] == "CommandExecuted" && parts.Length == 4)
                {
                    // A null attribute makes the handler print "none".
                    control.CommandExecuted(parts[1], parts[2], parts[3], null);
                }
                else
                {
                    Console.Error.WriteLine("Unknown notification: {0}", notification);
                    return 1;
                }
            }

            // With no ActiveX control behind ctrl, the Window getter throws
            // InvalidActiveXStateException, as the tests expect, and its message is printed
            // instead.
            try
            {
                Console.WriteLine("Window: {0}", ctrl.Window);
            }
            catch (AxHost.InvalidActiveXStateException ex)
            {
                Console.WriteLine("Window: {0}", ex.Message);
            }
            return 0;
        }
    }
}
