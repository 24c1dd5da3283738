/*
 * Records a widening value for one side at a station rounded to six places. Only linear
 * transitions are accepted and are stored as wideningType 1, while the three-argument constructor
 * leaves wideningType at 0.
 */
using System;
using Autodesk.Civil;
using Autodesk.Civil.DatabaseServices;

namespace AlignmentCalc
{
    internal class Widening : EachPoint
    {
        public string side;
        public double accumStation;
        public double wideningValue;
        public double wideningType;
        public Widening(string side, double accumStation, double wideningValue)
        {
            this.side = side;
            this.accumStation = System.Math.Round(accumStation, 6);
            this.wideningValue = wideningValue;
        }
        public Widening(string side, double accumStation, double wideningValue, TransitionType wideningType)
        {
            // Any transition other than Linear throws ArgumentOutOfRangeException before any field
            // is set.
            if (wideningType != TransitionType.Linear)
            {
                throw new ArgumentOutOfRangeException("一次拡幅以外には未対応です。");
            }

            this.side = side;
            this.accumStation = System.Math.Round(accumStation, 6);
            this.wideningValue = wideningValue;
            this.wideningType = 1;
        }
    }
}
