// Stand-in for DataLoaderServiceUpdater.exe, the program the data loader starts to update itself
// (Core.Update copies the service's folder to _tmp and runs it from there); the real updater is not
// in the repository. It downloads and replaces nothing: it prints one line naming the folder it runs
// from and its arguments, and exits 0.
using System;

namespace DataLoaderServiceUpdater
{
    static class Program
    {
        static int Main(string[] args)
        {
            Console.WriteLine($"DataLoaderServiceUpdater stand-in ran from {AppDomain.CurrentDomain.BaseDirectory} with arguments: {string.Join(" ", args)}");
            return 0;
        }
    }
}
