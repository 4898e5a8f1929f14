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
                double tmp = Convert.ToDouble(dataPoint);
                sum += tmp;
            }
            sum /= Sample.Length;
            Mean = sum;
        }

        public void GetVariance()
        {
            if (Double.IsNaN(Mean))
            {
                Mean = 0;
                foreach (var x in Sample)
                {
                    double tmp = Convert.ToDouble(x);
                    Mean += tmp;
                }
                Mean /= Sample.Length;
            }

            double sumVariance = 0;

            foreach (var x in Sample)
            {
                var tmp = Convert.ToDouble(x);
                sumVariance += Math.Pow(tmp - Mean, 2);
            }
            sumVariance /= (Sample.Length - 1);
            Variance = sumVariance;
        }
    }
}
