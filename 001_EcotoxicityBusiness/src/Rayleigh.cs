/*
 * Fits a two-parameter Rayleigh distribution, with scale Alpha and location Eta, from the LMoment
 * values of orders 2 and 1, and evaluates its CDF and quantile. The parameter constructor marks
 * the instance successful without any data, leaving Data, Mean and StdDev unset.
 */
using System;
using System.Collections.Generic;
using FuncLib.Functions;
using FuncLib.Optimization;
using MathNet.Numerics.Distributions;

namespace Ecotoxicity.Business
{
    public class Rayleigh : Distribution
    {
        public double Alpha { get; set; }
        public double Eta { get; set; }


        public override string DistributionName
        {
            get { return "Rayleigh"; }
        }

        public Rayleigh()
        {
            this.Success = false;
            this.ADValue = double.PositiveInfinity;
            this.BestFit = false;
            this.Parameters = new Dictionary<string, double>();
        }

        public Rayleigh(double alpha, double eta)
            : this()
        {
            this.Alpha = alpha;
            this.Eta = eta;

            this.Parameters.Clear();
            this.Parameters.Add("alpha", this.Alpha);
            this.Parameters.Add("eta", this.Eta);

            this.Success = true;
        }

        protected override Distribution CreateNewInstance()
        {
            return new Rayleigh();
        }

        public override void FitData(SampleData data)
        {
            this.Data = data;
            // Alpha = 2·L2/(√π(√2−1)). Eta is then chosen so that Eta + Alpha√(π/2) equals the
            // order-1 value.
            this.Alpha = 2 * (new LMoment(data.Sample, 2)).Value / (Math.Sqrt(Math.PI) * (Math.Sqrt(2) - 1));
            this.Eta = (new LMoment(data.Sample, 1)).Value - this.Alpha * Math.Sqrt(Math.PI / 2);
            this.Parameters.Clear();
            this.Parameters.Add("alpha", this.Alpha);
            this.Parameters.Add("eta", this.Eta);

            // Success is set whatever the sample, including a non-positive Alpha.
            this.Success = true;
        }

        public override double CDF(double x)
        {
            double retVal = 0;
            // The CDF is zero below the location Eta.
            if (x >= this.Eta)
                retVal = 1 - Math.Exp(-Math.Pow((x - this.Eta), 2) / (2 * Math.Pow(this.Alpha, 2)));
            return retVal;
        }

        public override double InverseCumulativeDistribution(double p)
        {
            // Example: Alpha 1, Eta 0 and p 0.5 give √(2 ln 2) ≈ 1.177; p = 1 gives infinity.
            return this.Eta + Math.Sqrt(-2 * Math.Pow(this.Alpha, 2) * Math.Log(1 - p));
        }
    }
}
