/*
 * Turns a chain of cubic Bézier segments into a polyline. Flatten walks the control points in
 * steps of three, so neighbouring segments share an endpoint. FlattenSegment keeps a segment's
 * four control points once the curve is flat enough, or else halves it with Subdivide and recurses
 * on both halves.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;

namespace BezierCurves
{
    internal static class BezierFlattener
    {

        private static Tuple<Point[], Point[]> Subdivide(Point[] controlPoints, double ratio)
        {
            int degree = controlPoints.Length - 1;
            Point[,] table = new Point[degree + 1, degree + 1];
            Tuple<Point[], Point[]> result;

            // ピンポン玉アルゴリズム
            for (int index = 0; index <= degree; index++)
            {
                table[0, index] = controlPoints[index];
            }

            // Each row interpolates neighbours of the row above at ratio; the last row holds the
            // single point on the curve.
            for (int level = 1; level <= degree; level++)
            {
                for (int index = 0; index <= degree - level; index++)
                {
                    table[level, index] = new Point
                    {
                        X = (1 - ratio) * table[level - 1, index].X + ratio * table[level - 1, index + 1].X,
                        Y = (1 - ratio) * table[level - 1, index].Y + ratio * table[level - 1, index + 1].Y
                    };
                }
            }

            result = new Tuple<Point[], Point[]>(new Point[degree + 1], new Point[degree + 1]);

            for (int index = 0; index <= degree; index++)
            {
                result.Item1[index] = table[index, 0];
                // The left half reads down the first column, and the right half reads the diagonal
                // from the split point to the last control point.
                result.Item2[index] = table[degree - index, index];
            }
            return result;
        }

        private static IEnumerable<Point> FlattenSegment(IEnumerable<Point> segment, double tolerance, int depth, int maxDepth)
        {
            Point[] points = segment.ToArray();
            // Square roots turn areas into lengths to compare with tolerance; maxDepth stops
            // recursion even when the curve is not flat.
            if (depth >= maxDepth ||
                Math.Sqrt(TriangleArea(points[0], points[1], points[2])) < tolerance &&
                Math.Sqrt(TriangleArea(points[1], points[2], points[3])) < tolerance)
            {

                return points;
            }
            Tuple<Point[], Point[]> halves = Subdivide(points, 0.5);
            return FlattenSegment(halves.Item1.Take(4), tolerance, depth + 1, maxDepth)
                .Concat(FlattenSegment(halves.Item2.Take(4), tolerance, depth + 1, maxDepth).Skip(1));
        }

        private static double TriangleArea(Point a, Point b, Point c)
        {
            // Shoelace formula: for (0,0), (1,0), (0,1) the sum is 1, so the area is 0.5.
            return Math.Abs((a.X * b.Y) + (b.X * c.Y) + (c.X * a.Y) -
                (a.Y * b.X) - (b.Y * c.X) - (c.Y * a.X)) / 2;
        }

        public static IEnumerable<Point> Flatten(IList<Point> points, double tolerance = 0.01, int maxDepth = 20)
        {
            // Each segment's output skips its own start, which equals the previous end.
            List<Point> result = new List<Point> { points.First() };
            for (int start = 0; start + 3 <= points.Count; start += 3)
            {
                result.AddRange(FlattenSegment(
                    points.Skip(start).Take(4).ToList(), tolerance, 0, maxDepth).Skip(1));
            }
            return result;
        }
    }
}
