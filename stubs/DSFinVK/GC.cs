// Stand-in for System.GC, compiled into DSFinVK only when not building on Windows.
// Mono throws NotImplementedException from GC.WaitForFullGCComplete, which the export calls after
// every table. Inside namespace DSFinVK this class is found before System.GC, so the files in
// 001_DSFinVK/src stay as they are.
namespace DSFinVK
{
    internal static class GC
    {
        public static void Collect()
        {
            System.GC.Collect();
        }

        public static void Collect(int generation, System.GCCollectionMode mode)
        {
            System.GC.Collect(generation, mode);
        }

        /// <summary>
        /// No full-GC notification is ever registered, so this answers as .NET does then.
        /// </summary>
        public static System.GCNotificationStatus WaitForFullGCComplete()
        {
            return System.GCNotificationStatus.NotApplicable;
        }
    }
}
