// Fits every species-sensitivity distribution to the toxicity data of a tab-delimited .txt/.csv, a comma-separated .csv or an .xlsx file's "Sheet1" (first row the
// column names, last column the concentrations), ranks them by Anderson-Darling and prints the best fit's HC5.
// The distributions are fitted to log10 of the concentrations.
using System;
using System.Data;
using System.Globalization;
using System.IO;
using System.Linq;
using Ecotoxicity.Business;

namespace SsdFit
{
    public static class Program
    {
        public static int Main(string[] args)
        {
            if (args.Length != 1)
            {
                Console.Error.WriteLine("usage: SsdFit <toxicity data file (.txt, .csv or .xlsx)>");
                return 1;
            }

            DataTable table = Files.GetAsDataTable(args[0], worksheetDataTableAddress: null);
            var data = new SampleData(table.Rows.Count);
            for (int i = 0; i < table.Rows.Count; i++)
            {
                data.Sample[i] = Math.Log10(Convert.ToDouble(table.Rows[i][table.Columns.Count - 1], CultureInfo.InvariantCulture));
            }
            data.GetMean();
            data.GetVariance();
            Console.WriteLine("{0} values of {1}, fitted as log10", data.Sample.Length, table.Columns[table.Columns.Count - 1].ColumnName);

            var distributions = new DistributionCollection(data);
            foreach (var distribution in distributions)
            {
                distribution.FitData(data);
                distribution.GetADValue();
                Console.WriteLine("{0,-12} AD = {1,8:F4}  {2}", distribution.DistributionName, distribution.ADValue,
                    string.Join(", ", distribution.Parameters.Select(p => p.Key + " = " + p.Value.ToString("F4"))));
            }

            var best = distributions.GetBestFit();
            best.GetHC5(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data"));
            Console.WriteLine("Best fit: {0}", best.DistributionName);
            Console.WriteLine("HC5 = {0:F4} ({1:F4} - {2:F4}) log10; {3:G4} ({4:G4} - {5:G4})", best.HC5, best.LLHC5, best.ULHC5,
                Math.Pow(10, best.HC5), Math.Pow(10, best.LLHC5), Math.Pow(10, best.ULHC5));
            return 0;
        }
    }
}
