/*
 * Runs FMain500FS9 as the main window on a single-threaded apartment thread.
 */
namespace BraviVex
{
    static class Program
    {
        [System.STAThread]
        static void Main()
        {
            System.Windows.Forms.Application.Run(new FMain500FS9());
        }
    }
}
