/*
 * Pairs an offset alignment with its signed extreme offset, so the widening report can sort
 * candidates and pick one per side.
 */
using Autodesk.Civil.DatabaseServices;

namespace AlignmentCalc._Commands
{
    /// <summary>
    /// オフセット線形のAlignとMaxOffsetの組
    /// </summary>
    class AlignOffset
    {
        internal Alignment Align;
        internal double MaxOffset;

        internal AlignOffset(Alignment align, double maxOffset)
        {
            this.Align = align;
            this.MaxOffset = maxOffset;
        }
    }
}
