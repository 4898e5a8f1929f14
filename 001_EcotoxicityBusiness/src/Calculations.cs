using System;
using System.Data;
using System.Globalization;
using System.IO;

namespace Ecotoxicity.Business
{
    public class Calculations
    {
        public const string KValuesFileName = "kvalues.txt";

        //Extrapolation constant k for a sample of size n: level "Lower", "Median" or "Upper",
        //read from the k table (tab-delimited: n, Lower, Median, Upper) in the given directory.
        public static double GetkValue(string level, int n, string directory)
        {
            DataTable kValues = Files.GetAsDataTable(Path.Combine(directory, KValuesFileName));
            foreach (DataRow row in kValues.Rows)
            {
                if (Convert.ToInt32(row["n"]) == n)
                    return Convert.ToDouble(row[level], CultureInfo.InvariantCulture);
            }
            return double.NaN;
        }
    }
}
