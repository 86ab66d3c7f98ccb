using System;
using System.Windows;

namespace BezierCurves
{
    // Flattens a two-segment cubic Bezier with the default tolerance and prints the points.
    internal static class Program
    {
        private static void Main()
        {
            Point[] controlPoints =
            {
                new Point(0, 0), new Point(1, 2), new Point(3, 2), new Point(4, 0),
                new Point(5, -2), new Point(7, -2), new Point(8, 0)
            };
            foreach (Point point in BezierFlattener.Flatten(controlPoints))
            {
                Console.WriteLine("{0:0.####}, {1:0.####}", point.X, point.Y);
            }
        }
    }
}
