// Stand-in for FuncLib's BFGS optimizer (FuncLib.Optimization), which NuGet does not serve: minimises a
// Function over its Variables with MathNet.Numerics' BfgsMinimizer, fed the function's exact gradient.
// Points where the function is undefined (non-finite value or gradient) count as worse than any other, so that
// the line search steps back from them. Only the members the callers use.
using System.Collections.Generic;
using System.Linq;
using FuncLib.Functions;
using MathNet.Numerics.LinearAlgebra;
using MathNet.Numerics.Optimization;

namespace FuncLib.Optimization
{
    public class VariableCollection : List<Variable>
    {
        public void Add(params Variable[] variables)
        {
            AddRange(variables);
        }
    }

    public class OptimizerResult
    {
        public Point OptimalPoint { get; private set; }
        public double OptimalValue { get; private set; }
        public bool Status { get; private set; }

        public OptimizerResult(Point optimalPoint, double optimalValue, bool status)
        {
            OptimalPoint = optimalPoint;
            OptimalValue = optimalValue;
            Status = status;
        }
    }

    public class BfgsOptimizer
    {
        private const double OutsideDomain = 1e300;
        private List<Variable> _variables;

        public VariableCollection Variables { get; private set; }
        public int MaxIterations { get; set; }
        public Function ObjectiveFunction { get; set; }

        public BfgsOptimizer()
        {
            Variables = new VariableCollection();
            MaxIterations = 1000;
        }

        public void Prepare()
        {
            _variables = new List<Variable>(Variables);
        }

        public OptimizerResult Run(params VariableAssignment[] initialPoint)
        {
            var start = Vector<double>.Build.Dense(_variables.Count,
                i => initialPoint.First(a => a.Variable == _variables[i]).Value);
            var objective = MathNet.Numerics.Optimization.ObjectiveFunction.Gradient(x =>
            {
                var gradient = new double[_variables.Count];
                double value = ObjectiveFunction.Evaluate(ToPoint(x), _variables, gradient);
                if (double.IsNaN(value) || double.IsInfinity(value) || gradient.Any(g => double.IsNaN(g) || double.IsInfinity(g)))
                {
                    value = OutsideDomain;
                    gradient = new double[_variables.Count];
                }
                return (value, Vector<double>.Build.Dense(gradient));
            });
            try
            {
                var result = new BfgsMinimizer(1e-8, 1e-10, 1e-10, MaxIterations).FindMinimum(objective, start);
                double optimalValue = result.FunctionInfoAtMinimum.Value;
                bool defined = optimalValue < OutsideDomain;
                return new OptimizerResult(ToPoint(result.MinimizingPoint), defined ? optimalValue : double.NaN, defined);
            }
            catch (OptimizationException)
            {
                return new OptimizerResult(ToPoint(start), double.NaN, false);
            }
        }

        private Point ToPoint(Vector<double> x)
        {
            var point = new Point();
            for (int i = 0; i < _variables.Count; i++)
                point[_variables[i]] = x[i];
            return point;
        }
    }
}
