/*
 * Holds the Revit UI application, its active UI document, that document and the application
 * services as static properties. Init sets all four together from command data, and they stay null
 * until it runs.
 */
using Autodesk.Revit.ApplicationServices;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
namespace EduRevitAPI
{
    public static class EduRevitApi
    {
        public static UIApplication UIapp { get; private set; }


        public static UIDocument UIdoc { get; private set; }


        public static Document doc { get; private set; }


        public static Autodesk.Revit.ApplicationServices.Application app { get; private set; }

        public static void Init(ExternalCommandData commandData)
        {
            UIapp = commandData.Application;
            UIdoc = UIapp.ActiveUIDocument;
            doc = UIdoc.Document;
            app = UIapp.Application;
        }
    }
}
