using System;
using System.Linq;
using System.Windows;
using Xunit;

namespace BezierCurves.Tests
{
    public class BezierFlattenerTests
    {
        private static readonly Point[] TwoSegments =
        {
            new Point(0, 0), new Point(1, 2), new Point(3, 2), new Point(4, 0),
            new Point(5, -2), new Point(7, -2), new Point(8, 0)
        };

        private static Point OnCubic(Point[] p, int start, double t)
        {
            double u = 1 - t;
            double a = u * u * u, b = 3 * u * u * t, c = 3 * u * t * t, d = t * t * t;
            return new Point(
                a * p[start].X + b * p[start + 1].X + c * p[start + 2].X + d * p[start + 3].X,
                a * p[start].Y + b * p[start + 1].Y + c * p[start + 2].Y + d * p[start + 3].Y);
        }

        private static double DistanceToCurve(Point point, Point[] p)
        {
            double best = double.MaxValue;
            for (int start = 0; start + 3 < p.Length; start += 3)
            {
                for (int i = 0; i <= 20000; i++)
                {
                    best = Math.Min(best, (OnCubic(p, start, i / 20000.0) - point).Length);
                }
            }
            return best;
        }

        [Fact]
        public void FlattenFollowsTheCurveFromFirstToLastPointWithTheJointOnce()
        {
            Point[] result = BezierFlattener.Flatten(TwoSegments).ToArray();

            Assert.True(result.Length > TwoSegments.Length);
            Assert.Equal(TwoSegments[0], result.First());
            Assert.Equal(TwoSegments[6], result.Last());
            Assert.Single(result, p => p == TwoSegments[3]);
            Assert.All(result, p => Assert.True(DistanceToCurve(p, TwoSegments) < 0.01, p.ToString()));
        }

        [Fact]
        public void FlatSegmentIsNotSubdivided()
        {
            Point[] line = { new Point(0, 0), new Point(1, 1), new Point(2, 2), new Point(3, 3) };

            Assert.Equal(line, BezierFlattener.Flatten(line, 0.01, 4).ToArray());
        }

        [Fact]
        public void MaxDepthBoundsTheSubdivision()
        {
            Point[] segment = TwoSegments.Take(4).ToArray();

            Assert.Equal(segment, BezierFlattener.Flatten(segment, 0.01, 0).ToArray());
            // Each level at most doubles the leaves, and each leaf adds three points.
            Assert.Equal(1 + 3 * 8, BezierFlattener.Flatten(segment, 1e-9, 3).Count());
        }
    }
}
