// Part of the stand-in for the Revit API (Revit is a CAD host that no package registry serves):
// what the grading of 002_EduRevitAPI reads beside the core: the element classes it collects, the
// types of floors and roofs, the project information fields (parameters by their Revit names), and
// solids that can be disposed.
using System;

namespace Autodesk.Revit.DB
{
    public partial class Floor { public FloorType FloorType => doc.GetElement(typeId) as FloorType; }
    public partial class RoofBase { public RoofType RoofType => doc.GetElement(typeId) as RoofType; }
    public partial class WallFoundation : Element { }
    public partial class HostedSweep : Element { }
    public partial class Opening : Element { }
    public partial class ViewSchedule : View { }

    public partial class ProjectInfo
    {
        public string Number => Text("Project Number");
        public string Author => Text("Author");
        public string Address => Text("Project Address");
        public string ClientName => Text("Client Name");
        string Text(string name) => ParamValue(name, "") as string ?? "";
    }

    public partial class Solid : IDisposable
    {
        public void Dispose() { }
    }
}

namespace Autodesk.Revit.DB.Architecture
{
    public partial class Stairs : Element { }
}
