/*
 * Holds a sample together with Density and CDF arrays of the same length. Mean and Variance are
 * stored only when GetMean and GetVariance are called, and stay 0 until then.
 */
using System;

namespace Ecotoxicity.Business
{
    public class SampleData
    {
        public double[] Sample { get; set; }
        public double[] Density { get; set; }
        public double[] CDF { get; set; }
        public double Mean { get; set; }
        public double Variance { get; set; }

        public SampleData(int length)
        {
            Sample = new double[length];
            Density = new double[length];
            CDF = new double[length];
        }

        public void GetMean()
        {
            double sum = 0;
            foreach (var dataPoint in Sample)
            {
                sum += dataPoint;
            }
            sum /= Sample.Length;
            Mean = sum;
        }

        /// <summary>
        /// Recomputes the mean only when it is NaN, as after GetMean on an empty sample. An unset
        /// Mean is 0 and is used as is, so GetMean must come first. Divides by n−1, e.g. 1 and 3
        /// give ((−1)² + 1²)/1 = 2.
        /// </summary>
        public void GetVariance()
        {
            if (Double.IsNaN(Mean))
            {
                Mean = 0;
                foreach (var x in Sample)
                {
                    Mean += x;
                }
                Mean /= Sample.Length;
            }

            double sumVariance = 0;

            foreach (var x in Sample)
            {
                sumVariance += Math.Pow(x - Mean, 2);
            }
            sumVariance /= (Sample.Length - 1);
            Variance = sumVariance;
        }
    }
}
