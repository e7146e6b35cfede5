using System;
using System.Linq;
using System.Threading;
using System.Windows.Forms;

// Every component shows the evaluation notice; message boxes shown at once from parallel tests
// crash libgdiplus under Mono, so the tests run one at a time.
[assembly: Xunit.CollectionBehavior(DisableTestParallelization = true)]

namespace nsoftware.Tests
{
    /// <summary>
    /// Every component shows the evaluation notice when it is created. This watcher closes the
    /// notice's message box as a user would, so that tests go on behind it.
    /// </summary>
    public abstract class ComponentTest
    {
        private static int started;

        protected ComponentTest()
        {
            if (Interlocked.Exchange(ref started, 1) == 1) return;
            new Thread(() =>
            {
                for (;;)
                {
                    Thread.Sleep(100);
                    try
                    {
                        foreach (Form form in Application.OpenForms.Cast<Form>().ToArray())
                            form.BeginInvoke(new Action(form.Close));
                    }
                    catch (Exception) { }
                }
            }) { IsBackground = true }.Start();
        }
    }
}
