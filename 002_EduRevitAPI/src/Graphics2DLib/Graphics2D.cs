using System.Collections.Generic;
using System.Linq;
using Autodesk.Revit.DB;
using CadLib;
using EduRevitAPI;
using GraphicsMathLib;

namespace Graphics2DLib
{
    public class Graphics2D
    {
        /// <summary>
        /// The plan outline of an element in millimetres: the hull of its solids' corners seen from above,
        /// anticlockwise. The block stays null for an element with no solid.
        /// </summary>
        public static void GetBoardGraphy(Document doc, Autodesk.Revit.ApplicationServices.Application app, Element element, ref GraphicsBlock block)
        {
            var pts = GetElementClass.GetSolidFromInstance(doc, element)
                .SelectMany(s => s.Edges.Cast<Edge>()).Select(e => e.AsCurve())
                .SelectMany(c => new[] { c.GetEndPoint(0), c.GetEndPoint(1) })
                .Select(p => (X: Unit.CovertToMilliMeters(p.X), Y: Unit.CovertToMilliMeters(p.Y)))
                .Distinct().OrderBy(p => p.X).ThenBy(p => p.Y).ToList();
            if (pts.Count < 3) return;
            // Lower and upper chains of the hull (monotone chain); each drops the points that turn clockwise.
            var hull = new List<(double X, double Y)>();
            foreach (var chain in new[] { pts, Enumerable.Reverse(pts).ToList() })
            {
                int start = hull.Count;
                foreach (var p in chain)
                {
                    while (hull.Count >= start + 2 && Cross(hull[hull.Count - 2], hull[hull.Count - 1], p) <= 1e-9)
                        hull.RemoveAt(hull.Count - 1);
                    hull.Add(p);
                }
                hull.RemoveAt(hull.Count - 1);
            }
            if (hull.Count < 3) return;
            block = new GraphicsBlock();
            block.Points.AddRange(hull);
        }

        private static double Cross((double X, double Y) o, (double X, double Y) a, (double X, double Y) b)
            => (a.X - o.X) * (b.Y - o.Y) - (a.Y - o.Y) * (b.X - o.X);
    }
}
