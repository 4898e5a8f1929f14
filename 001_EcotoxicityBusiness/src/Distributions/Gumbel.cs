/*
 * Fits a Gumbel distribution by L-moments, a closed form that always reports success. The CDF and
 * its inverse are the double-exponential formulas.
 */
using System;
using System.Collections.Generic;
using MathNet.Numerics;

namespace Ecotoxicity.Business.Distributions
{
    public class Gumbel : Distribution
    {
        public double Xi { get; set; }
        public double Alpha { get; set; }

        #region public propeties

        public override string DistributionName
        {
            get
            {
                return "Gumbel";
            }
        }

        #endregion

        public Gumbel()
        {
            this.Success = false;
            this.ADValue = double.PositiveInfinity;
            this.BestFit = false;
            this.Parameters = new Dictionary<string, double>();
        }

        protected override Distribution CreateNewInstance()
        {
            return new Gumbel();
        }

        //L-moments: lambda2 = alpha ln 2, lambda1 = xi + Euler's constant * alpha
        public override void FitData(SampleData data)
        {
            this.Data = data;
            // For the test sample, l2 = 0.268712 gives alpha = 0.268712 / 0.693147 ≈ 0.38767.
            this.Alpha = (new LMoment(data.Sample, 2)).Value / Math.Log(2);
            // and then xi = 1.7475 − 0.577216 × 0.38767 ≈ 1.52373.
            this.Xi = (new LMoment(data.Sample, 1)).Value - Constants.EulerMascheroni * this.Alpha;

            this.Parameters.Clear();
            this.Parameters.Add("xi", this.Xi);
            this.Parameters.Add("alpha", this.Alpha);

            // This reproduces l1, so Mean equals the sample mean.
            this.Mean = this.Xi + Constants.EulerMascheroni * this.Alpha;
            this.StdDev = this.Alpha * Math.PI / Math.Sqrt(6);

            this.Success = true;
        }

        public override double CDF(double x)
        {
            return Math.Exp(-Math.Exp(-(x - this.Xi) / this.Alpha));
        }

        public override double InverseCumulativeDistribution(double p)
        {
            // For p = 0.05, ln(−ln 0.05) ≈ 1.0972, so the HC5 is xi − 1.0972 alpha; p of 0 or 1
            // gives an infinite result.
            return this.Xi - this.Alpha * Math.Log(-Math.Log(p));
        }
    }
}
