/*
 * Numeric helpers. The Anderson–Darling and percentile functions sort the list or array they are
 * given in place, so the caller's order is lost.
 */
using System;
using System.Collections.Generic;

namespace Ecotoxicity.Business
{
    public class Formulas
    {
        /// <summary>
        /// Takes the n-th root of the running product, e.g. 2 and 8 give √16 = 4. The product can
        /// overflow or underflow for long samples, and a negative product gives NaN unless n is 1.
        /// </summary>
        public static double GetGeometricMean(List<double> data)
        {
            int i;
            double product = 1;
            for (i = 0; i <= data.Count - 1; i++)
            {
                product = product*data[i];
            }

            return Math.Pow(product, 1.0/data.Count);
        }

        /// <summary>
        /// Returns 1 for 0 and for negatives. Above 20 the long result silently wraps.
        /// </summary>
        public static long Factorial(int factor)
        {
            if (factor > 1)
            {
                return factor * Factorial(factor = factor - 1);
            }
            else
            {
                return 1;
            }
        }

        public static double ConvertMolToMicroGram(double data)
        {
            // Multiplies by a fixed factor, e.g. 0.001 gives 207200.
            return data * 207.2 * 1000000;
        }

        public static double AndersonDarlingStatistics(List<double> CDFValues)
        {
            double sum = 0;

            CDFValues.Sort();

            int n = CDFValues.Count;

            // A² = −n − Σ(2i−1)(ln F(i) + ln(1−F(n+1−i)))/n over the sorted values; for n = 1 and
            // F = 0.5 it is −1 + 1.386 = 0.386. A value of exactly 0 or 1 makes a log infinite.
            for (int i = 1; i <= n; i++)
            {
                sum += (2 * i - 1)*(Math.Log(CDFValues[i - 1]) + Math.Log(1 - CDFValues[n - i]))/n;
            }

            return -n - sum;
        }

        public static double AndersonDarlingStatistics(double[] CDFValues)
        {
            double sum = 0;

            Array.Sort(CDFValues);

            int n = CDFValues.Length;

            for (int i = 1; i <= n; i++)
            {
                sum += (2 * i - 1) * (Math.Log(CDFValues[i - 1]) + Math.Log(1 - CDFValues[n - i]))/n;
            }

            return -n - sum;
        }

        public static double GetPercentile(int percent, double[] data)
        {
            Array.Sort(data);
            if(data.Length == 0) return Double.NaN;
            if(data.Length == 1) return data[0];

            // For percent 5 the step is 20. A length of 40 divides evenly and interpolates one
            // twentieth of the way from data[1] to data[2]. A length of 30 takes data[ceil(1.5)−1]
            // = data[1]. Convert.ToInt32 rounds the remainder, so a remainder under 0.5 also
            // counts as even.
            double increment = 100d/percent;

            if (Convert.ToInt32(data.Length%increment) == 0)
            {
                double increase = (data[Convert.ToInt32(data.Length/increment)] - data[Convert.ToInt32(data.Length/increment - 1)])/( increment );
                return data[Convert.ToInt32(data.Length/increment-1)] + increase;
            }
            return data[(int)Math.Ceiling(data.Length/increment) - 1];
        }
    }
}
