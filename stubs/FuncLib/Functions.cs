// Stand-in for FuncLib's functions (FuncLib.Functions), which NuGet does not serve: a Function is an expression
// of Variables built with operators, implicit constants, Log, Exp and Pow; it evaluates its value and exact
// gradient at a Point. Only the members the callers use.
using System;
using System.Collections.Generic;

namespace FuncLib.Functions
{
    public abstract class Function
    {
        // Value at the point; gradient[i] receives the derivative with respect to variables[i].
        internal abstract double Evaluate(Point point, IList<Variable> variables, double[] gradient);

        public static implicit operator Function(double constant)
        {
            return new ConstantFunction(constant);
        }

        public static Function operator +(Function a, Function b)
        {
            return new BinaryFunction(a, b, (x, y) => x + y, (x, y) => 1, (x, y) => 1);
        }

        public static Function operator -(Function a, Function b)
        {
            return new BinaryFunction(a, b, (x, y) => x - y, (x, y) => 1, (x, y) => -1);
        }

        public static Function operator *(Function a, Function b)
        {
            return new BinaryFunction(a, b, (x, y) => x * y, (x, y) => y, (x, y) => x);
        }

        public static Function operator /(Function a, Function b)
        {
            return new BinaryFunction(a, b, (x, y) => x / y, (x, y) => 1 / y, (x, y) => -x / (y * y));
        }

        public static Function operator -(Function a)
        {
            return new UnaryFunction(a, x => -x, x => -1);
        }

        public static Function Log(Function a)
        {
            return new UnaryFunction(a, Math.Log, x => 1 / x);
        }

        public static Function Exp(Function a)
        {
            return new UnaryFunction(a, Math.Exp, Math.Exp);
        }

        public static Function Pow(Function a, Function b)
        {
            return new BinaryFunction(a, b, Math.Pow, (x, y) => y * Math.Pow(x, y - 1), (x, y) => Math.Pow(x, y) * Math.Log(x));
        }
    }

    public class Variable : Function
    {
        public string Name { get; private set; }

        public Variable(string name)
        {
            Name = name;
        }

        internal override double Evaluate(Point point, IList<Variable> variables, double[] gradient)
        {
            int index = variables.IndexOf(this);
            if (index >= 0)
                gradient[index] = 1;
            return point[this];
        }

        public static VariableAssignment operator |(Variable variable, double value)
        {
            return new VariableAssignment(variable, value);
        }
    }

    public class VariableAssignment
    {
        public Variable Variable { get; private set; }
        public double Value { get; private set; }

        public VariableAssignment(Variable variable, double value)
        {
            Variable = variable;
            Value = value;
        }
    }

    public class Point
    {
        private readonly Dictionary<Variable, double> _values = new Dictionary<Variable, double>();

        public double this[Variable variable]
        {
            get { return _values[variable]; }
            set { _values[variable] = value; }
        }
    }

    internal class ConstantFunction : Function
    {
        private readonly double _constant;

        public ConstantFunction(double constant)
        {
            _constant = constant;
        }

        internal override double Evaluate(Point point, IList<Variable> variables, double[] gradient)
        {
            return _constant;
        }
    }

    internal class UnaryFunction : Function
    {
        private readonly Function _a;
        private readonly Func<double, double> _f, _df;

        public UnaryFunction(Function a, Func<double, double> f, Func<double, double> df)
        {
            _a = a;
            _f = f;
            _df = df;
        }

        internal override double Evaluate(Point point, IList<Variable> variables, double[] gradient)
        {
            var ga = new double[gradient.Length];
            double x = _a.Evaluate(point, variables, ga);
            for (int i = 0; i < gradient.Length; i++)
                gradient[i] = ga[i] == 0 ? 0 : _df(x) * ga[i];
            return _f(x);
        }
    }

    internal class BinaryFunction : Function
    {
        private readonly Function _a, _b;
        private readonly Func<double, double, double> _f, _dfa, _dfb;

        public BinaryFunction(Function a, Function b, Func<double, double, double> f,
            Func<double, double, double> dfa, Func<double, double, double> dfb)
        {
            _a = a;
            _b = b;
            _f = f;
            _dfa = dfa;
            _dfb = dfb;
        }

        internal override double Evaluate(Point point, IList<Variable> variables, double[] gradient)
        {
            var ga = new double[gradient.Length];
            var gb = new double[gradient.Length];
            double x = _a.Evaluate(point, variables, ga);
            double y = _b.Evaluate(point, variables, gb);
            for (int i = 0; i < gradient.Length; i++)
                gradient[i] = (ga[i] == 0 ? 0 : _dfa(x, y) * ga[i]) + (gb[i] == 0 ? 0 : _dfb(x, y) * gb[i]);
            return _f(x, y);
        }
    }
}
