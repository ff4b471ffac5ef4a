/*
 * Holds one graph sample: an X and Y value plus a timestamp, each a public mutable field.
 */
using System;

namespace GraphControls
{
    public class GraphDataPoint
    {
        public double Y;
        public double X;
        public DateTime PointTime;

        /// <summary>
        /// Arguments come in X, Y, time order.
        /// </summary>
        public GraphDataPoint(double ValueX, double ValueY, DateTime Time)
        {
            Y = ValueY;
            X = ValueX;
            PointTime = Time;
        }
    }
}
