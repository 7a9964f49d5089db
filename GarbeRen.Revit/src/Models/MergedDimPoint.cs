/*
 * Holds a dimension point, its list of orientation strings and a wall flag; the constructor stores
 * the given list itself, not a copy.
 */
namespace GarbeRen.Revit.Models;

public class MergedDimPoint
{
  public XYZ Point;
  public List<string> Orientations;
  public bool IsWall;

  public MergedDimPoint(XYZ pt, List<string> orientations, bool isWall)
  {
    Point = pt;
    Orientations = orientations;
    IsWall = isWall;
  }
}
