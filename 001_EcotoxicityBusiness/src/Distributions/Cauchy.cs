/*
 * Fits a Cauchy location x0 and scale gamma by maximum likelihood. The BFGS optimizer minimises
 * the summed negative log-density from robust starting values, and the CDF and its inverse use the
 * closed forms.
 */
using System;
using System.Collections.Generic;
using FuncLib.Functions;
using FuncLib.Optimization;
using MathNet.Numerics.Statistics;

namespace Ecotoxicity.Business.Distributions
{
    public class Cauchy : Distribution
    {
        public double X0 { get; set; }
        public double Gamma { get; set; }

        #region public propeties

        public override string DistributionName
        {
            get
            {
                return "Cauchy";
            }
        }

        #endregion

        public Cauchy()
        {
            this.Success = false;
            this.ADValue = double.PositiveInfinity;
            this.BestFit = false;
            this.Parameters = new Dictionary<string, double>();
        }

        protected override Distribution CreateNewInstance()
        {
            return new Cauchy();
        }

        //Maximum likelihood; the scale enters squared so that the search may cross zero
        public override void FitData(SampleData data)
        {
            this.Data = data;

            var x0 = new Variable("x0");
            var gamma = new Variable("gamma");

            // Each term is minus the log of the density gamma / (pi (gamma² + (x − x0)²)), with
            // ln|gamma| written as ln(gamma²)/2, so minimising the sum maximises the likelihood.
            Function likelihood = 0;
            foreach (double x in data.Sample)
            {
                likelihood += Function.Log(Math.PI) + Function.Log(gamma * gamma + Function.Pow(x - x0, 2))
                    - Function.Log(gamma * gamma) / 2;
            }

            var optimizer = new BfgsOptimizer();
            optimizer.Variables.Add(x0, gamma);
            optimizer.MaxIterations = 1000;
            optimizer.ObjectiveFunction = likelihood;

            optimizer.Prepare();
            // The Cauchy quartiles sit at x0 ± gamma, so the median and half the interquartile
            // range are direct first estimates.
            var result = optimizer.Run(x0 | Statistics.Median(data.Sample),
                gamma | Statistics.InterquartileRange(data.Sample) / 2);

            this.X0 = result.OptimalPoint[x0];
            // Gamma appears only squared in the objective, so the optimum may land on a negative
            // value; only its size counts.
            this.Gamma = Math.Abs(result.OptimalPoint[gamma]);
            this.Parameters.Clear();
            this.Parameters.Add("x0", this.X0);
            this.Parameters.Add("gamma", this.Gamma);

            this.Success = result.Status && !Double.IsNaN(result.OptimalValue);
        }

        public override double CDF(double x)
        {
            return 0.5 + Math.Atan((x - this.X0) / this.Gamma) / Math.PI;
        }

        public override double InverseCumulativeDistribution(double p)
        {
            // For p = 0.05, tan(−0.45π) ≈ −6.314, so the HC5 is x0 − 6.314 gamma, far below the
            // median because of the long tails.
            return this.X0 + this.Gamma * Math.Tan(Math.PI * (p - 0.5));
        }
    }
}
