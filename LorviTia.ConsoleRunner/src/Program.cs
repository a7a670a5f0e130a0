/*
 * Calls StatistikExport.Exportera once with the running assembly's version and either the first
 * command-line argument or "normal", then waits for a key.
 */
using System;
using LorviTia.BL;
using System.Reflection;

namespace LorviTia.ConsoleRunner
{
    class Program
    {

        static void Main(string[] args)
        {
            StatistikExport exp = new StatistikExport();
            string LanveVikProgVersion = Assembly.GetExecutingAssembly().GetName().Version.ToString();

            // Only args[0] is used; any further arguments are ignored.
            if (args.Length > 0)
            {
                exp.Exportera(LanveVikProgVersion, args[0]);
            }
            else
                exp.Exportera(LanveVikProgVersion, "normal");
            Console.WriteLine("Finished, press any key to exit.");

            // Passing true keeps the pressed key from being echoed to the console.
            Console.ReadKey(true);
        }
    }

}
