/*
 * Fits a logistic distribution by L-moments, whose first two give mu and s directly, and supplies
 * the closed-form CDF and inverse. The fit always reports success.
 */
using System;
using System.Collections.Generic;

namespace Ecotoxicity.Business.Distributions
{
    public class Logistic : Distribution
    {
        public double Mu { get; set; }
        public double S { get; set; }

        #region public propeties

        public override string DistributionName
        {
            get
            {
                return "Logistic";
            }
        }

        #endregion

        public Logistic()
        {
            this.Success = false;
            this.ADValue = double.PositiveInfinity;
            this.BestFit = false;
            this.Parameters = new Dictionary<string, double>();
        }

        protected override Distribution CreateNewInstance()
        {
            return new Logistic();
        }

        //L-moments: lambda1 = mu, lambda2 = s
        public override void FitData(SampleData data)
        {
            this.Data = data;
            this.Mu = (new LMoment(data.Sample, 1)).Value;
            // For a logistic distribution the L-scale equals s exactly, so no conversion is
            // needed.
            this.S = (new LMoment(data.Sample, 2)).Value;

            this.Parameters.Clear();
            this.Parameters.Add("mu", this.Mu);
            this.Parameters.Add("s", this.S);

            this.Mean = this.Mu;
            this.StdDev = this.S * Math.PI / Math.Sqrt(3);

            this.Success = true;
        }

        public override double CDF(double x)
        {
            return 1 / (1 + Math.Exp(-(x - this.Mu) / this.S));
        }

        public override double InverseCumulativeDistribution(double p)
        {
            // For p = 0.05, ln(0.05 / 0.95) ≈ −2.9444, so the test sample's HC5 is 1.7475 − 2.9444
            // × 0.268712 ≈ 0.9563.
            return this.Mu + this.S * Math.Log(p / (1 - p));
        }
    }
}
