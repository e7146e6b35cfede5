using System;
using System.Linq;
using System.Threading;
using System.Windows.Forms;

// The notice's modal loop and the peers of the network tests don't share the process well with
// other test classes running at the same time.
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
                        // Only a notice that is already shown as modal is closed; closing it earlier
                        // breaks Mono's modal loop.
                        foreach (Form form in Application.OpenForms.Cast<Form>().ToArray())
                            if (form.Modal && form.Visible)
                                form.BeginInvoke(new Action(form.Close));
                    }
                    catch (Exception) { }
                }
            }) { IsBackground = true }.Start();
        }
    }
}
