/*
 * Pairs a Revit point with an orientation string and a wall flag, stored unchanged by the
 * constructor.
 */
using System;
using Autodesk.Revit.DB;

namespace GarbeRen.Revit.Models;

public class DimPoint
{
    public XYZ Point;
    public String Orientation;
    public Boolean IsWall;
    public DimPoint(XYZ pt, String orientation, Boolean isWall)
    {
        Point = pt;
        Orientation = orientation;
        IsWall = isWall;
    }
}
