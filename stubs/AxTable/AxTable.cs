// Stand-in for the interop types of the AxTable ActiveX control's type library, which can't be
// had here (Mono has no ActiveX). Only the members that AxInterop.AxTable.cs calls; no control
// implements them, so nothing here does any work.
namespace AxTable {
    public interface ICtrl
    {
        int Window { get; }

        ITable Table { get; }
    }

    public interface ITable
    {
    }

    public interface IError
    {
    }

    public interface IAttributeBase
    {
    }

    public interface _ITableEvents
    {
        void ReportMessage(IError pError);

        void CommandExecuted(string eventType, string commandClass, string commandName, IAttributeBase pAttribute);
    }
}
