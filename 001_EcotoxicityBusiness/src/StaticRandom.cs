/*
 * Gives each thread its own Random, seeded from the tick count plus an atomic increment, so
 * threads started together get different seeds.
 */
using System;
using System.Threading;

namespace Ecotoxicity.Business
{
    public static class StaticRandom
    {
        private static int seed = Environment.TickCount;

        private static readonly ThreadLocal<Random> random =
            new ThreadLocal<Random>(() => new Random(Interlocked.Increment(ref seed)));

        public static int Rand()
        {
            return random.Value.Next();
        }
    }
}
