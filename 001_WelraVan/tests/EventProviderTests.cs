using System;
using System.Reflection;
using System.Runtime.InteropServices;
using WelraVan;
using WelraVan.Stubs;
using Xunit;

public class EventProviderTests
{
    private readonly WelraVanEventSource source = new WelraVanEventSource();

    // Creates the provider the way the runtime does: from the event interface's attribute.
    private T Provider<T>()
    {
        var provider = typeof(T).GetCustomAttribute<ComEventInterfaceAttribute>()!.EventProvider;
        return (T)Activator.CreateInstance(provider, this.source)!;
    }

    private int InitDialogs(int hDlg)
    {
        int calls = 0;
        this.source.Fire(sink => { sink.InitDialog(hDlg); calls++; });
        return calls;
    }

    [Fact]
    public void DialogHandlersReceiveEventsAndReturnByRefValues()
    {
        var dialogs = this.Provider<__xnDialogs_Event>();
        int seen = 0;
        dialogs.WMCommand += (int hDlg, ref int w, ref int l) => { seen = hDlg; w = w * 2; l = -l; };
        dialogs.DialogOK += (ref bool cancel) => cancel = !cancel;

        int wParam = 21, lParam = 5;
        bool bCancel = false;
        this.source.Fire(sink => sink.WMCommand(3, ref wParam, ref lParam));
        this.source.Fire(sink => sink.DialogOK(ref bCancel));

        Assert.Equal((3, 42, -5, true), (seen, wParam, lParam, bCancel));
    }

    [Fact]
    public void EventsASinkWasNotSetUpForAreIgnored()
    {
        var dialogs = this.Provider<__xnDialogs_Event>();
        int closes = 0;
        dialogs.DialogClose += () => closes++;

        int wParam = 1, lParam = 2;
        this.source.Fire(sink => sink.WMCommand(1, ref wParam, ref lParam));
        Assert.Equal(1, this.InitDialogs(1));

        Assert.Equal((0, 1, 2), (closes, wParam, lParam));
    }

    [Fact]
    public void RemovingTakesOutTheFirstSinkAndTheLastOneReleasesTheConnectionPoint()
    {
        var dialogs = this.Provider<__xnDialogs_Event>();
        int a = 0, b = 0;
        __xnDialogs_InitDialogEventHandler ha = _ => a++, hb = _ => b++;
        dialogs.InitDialog += ha;
        dialogs.InitDialog += hb;

        dialogs.InitDialog -= ha;
        this.InitDialogs(1);
        Assert.Equal((0, 1), (a, b));

        // Unadvise comes first; ReleaseComObject then refuses the stand-in on this platform.
        Assert.Throws<PlatformNotSupportedException>(() => dialogs.InitDialog -= hb);
        Assert.Equal(0, this.InitDialogs(1));
    }

    [Fact]
    public void AHandlerAddedTwiceNeedsTwoRemoves()
    {
        var dialogs = this.Provider<__xnDialogs_Event>();
        int calls = 0;
        __xnDialogs_FileChangeEventHandler h = _ => calls++;
        dialogs.FileChange += h;
        dialogs.FileChange += h;
        dialogs.FileChange -= h;

        this.source.Fire(sink => sink.FileChange(1));
        Assert.Equal(1, calls);
        Assert.Throws<PlatformNotSupportedException>(() => dialogs.FileChange -= h);
        this.source.Fire(sink => sink.FileChange(1));
        Assert.Equal(1, calls);
    }

    [Fact]
    public void RemovingAHandlerNeverAddedChangesNothing()
    {
        var dialogs = this.Provider<__xnDialogs_Event>();
        int calls = 0;
        dialogs.TypeChange += _ => calls++;
        dialogs.TypeChange -= _ => calls++;
        dialogs.FolderChange -= _ => calls++;

        this.source.Fire(sink => sink.TypeChange(1));
        Assert.Equal(1, calls);
    }

    [Fact]
    public void TimerHandlersSubscribeAndUnsubscribe()
    {
        var timer = this.Provider<__xnTimer_Event>();
        int ticks = 0;
        __xnTimer_OnTimerEventHandler h = () => ticks++;
        timer.OnTimer += h;
        this.source.Fire(sink => sink.OnTimer());
        Assert.Equal(1, ticks);

        Assert.Throws<PlatformNotSupportedException>(() => timer.OnTimer -= h);
        this.source.Fire(sink => sink.OnTimer());
        Assert.Equal(1, ticks);
    }

    [Fact]
    public void DisposeUnadvisesEverySinkStillListed()
    {
        var dialogs = this.Provider<__xnDialogs_Event>();
        var timer = this.Provider<__xnTimer_Event>();
        int calls = 0;
        dialogs.InitDialog += _ => calls++;
        dialogs.FileChange += _ => calls++;
        timer.OnTimer += () => calls++;

        ((IDisposable)dialogs).Dispose();
        ((IDisposable)timer).Dispose();
        this.InitDialogs(1);
        this.source.Fire(sink => sink.FileChange(1));
        this.source.Fire(sink => sink.OnTimer());

        Assert.Equal(0, calls);
    }
}
