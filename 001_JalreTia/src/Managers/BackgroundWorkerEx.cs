/*
 * Derives from BackgroundWorker without adding or changing any behaviour.
 */
using System.ComponentModel;
using System.Runtime.CompilerServices;

namespace JalreTia.Managers
{
    public class BackgroundWorkerEx : BackgroundWorker
    {
        public BackgroundWorkerEx()
        {
        }
    }
}
