// Plays the runtime's COM interop: creates the event provider that the event interface's
// ComEventInterface attribute names, over the stand-in WelraVan event source.
using System;
using System.Reflection;
using System.Runtime.InteropServices;
using WelraVan;
using WelraVan.Stubs;

static T CreateProvider<T>(object source)
{
    var provider = typeof(T).GetCustomAttribute<ComEventInterfaceAttribute>()!.EventProvider;
    return (T)Activator.CreateInstance(provider, source)!;
}

var source = new WelraVanEventSource();
var dialogs = CreateProvider<__xnDialogs_Event>(source);
var timer = CreateProvider<__xnTimer_Event>(source);

dialogs.WMCommand += (int hDlg, ref int wParam, ref int lParam) =>
{
    Console.WriteLine($"WMCommand hDlg={hDlg} wParam={wParam} lParam={lParam}");
    wParam += 1;
    lParam = 0;
};
dialogs.DialogOK += (ref bool bCancel) =>
{
    Console.WriteLine($"DialogOK bCancel={bCancel}");
    bCancel = true;
};
__xnDialogs_InitDialogEventHandler initDialog = hDlg => Console.WriteLine($"InitDialog hDlg={hDlg}");
dialogs.InitDialog += initDialog;
__xnTimer_OnTimerEventHandler onTimer = () => Console.WriteLine("OnTimer");
timer.OnTimer += onTimer;

int wParam = 100, lParam = 200;
bool cancel = false;
source.Fire(sink => sink.WMCommand(7, ref wParam, ref lParam));
source.Fire(sink => sink.DialogOK(ref cancel));
source.Fire(sink => sink.InitDialog(7));
source.Fire(sink => sink.OnTimer());
Console.WriteLine($"back by ref: wParam={wParam} lParam={lParam} bCancel={cancel}");

dialogs.InitDialog -= initDialog;
source.Fire(sink => sink.InitDialog(8));
Console.WriteLine("InitDialog removed: fired again, no handler ran");

try
{
    timer.OnTimer -= onTimer;
}
catch (PlatformNotSupportedException ex)
{
    // The last handler's remove unadvises its sink, then releases the connection point.
    Console.WriteLine($"OnTimer removed, then releasing the connection point: {ex.Message}");
}
source.Fire(sink => sink.OnTimer());
Console.WriteLine("OnTimer fired again, no handler ran");

((IDisposable)dialogs).Dispose();
source.Fire(sink => sink.WMCommand(9, ref wParam, ref lParam));
Console.WriteLine("dialogs provider disposed: fired again, no handler ran");
