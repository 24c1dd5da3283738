/*
 * Three outcomes a selection window can report: None, OK or Canceled.
 */
using AlignmentCalc._Windows;
using Autodesk.Civil.ApplicationServices;
using AlignmentCalc._Utils;

namespace AlignmentCalc._Windows
{
    public enum SelectionWindowStatus
    {
        None,
        OK,
        Canceled,
    }
}
