// Part of the stand-in for the Revit API (Revit is a CAD host that no package registry serves):
// the enumerations the project uses. Numbers are the stand-in's own; model files name members.
namespace Autodesk.Revit.DB
{
    public enum BuiltInCategory
    {
        OST_Walls = -2000001, OST_Floors, OST_Roofs, OST_Doors, OST_Windows, OST_Columns, OST_StructuralColumns,
        OST_StructuralFraming, OST_StructuralFoundation, OST_Stairs, OST_Levels, OST_Grids, OST_Dimensions,
        OST_TextNotes, OST_Rooms, OST_RoomTags, OST_Furniture, OST_GenericModel, OST_Lines, OST_ProfileFamilies, OST_EdgeSlab,
        OST_FloorOpening, OST_ShaftOpening, OST_ArcWallRectOpening, OST_SWallRectOpening, OST_Schedules,
        OST_Views, OST_Materials, OST_ProjectInformation, OST_RvtLinks,
    }

    public enum BuiltInParameter
    {
        ALL_MODEL_FAMILY_NAME = -1000001, LEVEL_ELEV, LEVEL_IS_STRUCTURAL, FAMILY_LEVEL_PARAM, FAMILY_BASE_LEVEL_PARAM,
        FAMILY_TOP_LEVEL_PARAM, FAMILY_BASE_LEVEL_OFFSET_PARAM, FAMILY_TOP_LEVEL_OFFSET_PARAM,
        INSTANCE_SCHEDULE_ONLY_LEVEL_PARAM, INSTANCE_REFERENCE_LEVEL_PARAM, YZ_JUSTIFICATION, Y_JUSTIFICATION,
        Y_OFFSET_VALUE, Z_JUSTIFICATION, Z_OFFSET_VALUE, FLOOR_HAS_SLOPE_ARROW, FLOOR_HEIGHTABOVELEVEL_PARAM,
        FAMILY_NAME_PREFIX, EXTRUSION_START_PARAM, EXTRUSION_END_PARAM, TEXT_SIZE, TEXT_FONT, TEXT_WIDTH_SCALE,
        TEXT_STYLE_ITALIC, LINE_COLOR, SKETCH_LINE_STYLE, PROJECT_ISSUE_DATE,
    }

    public enum StorageType { None, Integer, Double, String, ElementId }
    public enum ChangePriority { Annotations, FamilySymbolsNamesPatternsLinks, FloorsRoofsStructuralWalls }
    public enum TransactionStatus { Uninitialized, Started, RolledBack, Committed }
    public enum FailureSeverity { Warning, Error }
    public enum FailureProcessingResult { Continue, ProceedWithCommit, ProceedWithRollBack }
    public enum ViewFamily { Invalid, ThreeDimensional }
    public enum MaterialFunctionAssignment { None, Structure, Finish1, Finish2 }
    public enum FillPatternTarget { Model }
    public enum FillPatternHostOrientation { ToView }
    public enum TextAlignFlags { TEF_ALIGN_RIGHT = 2, TEF_ALIGN_CENTER = 4 }
    public enum HorizontalTextAlignment { Left, Center, Right }
    public enum AnalyticalCurveSelector { WholeCurve, StartPoint }
    public enum BooleanOperationsType { Intersect }
    public enum SetComparisonResult { Disjoint, Overlap, Equal }
    public enum BuiltInParameterGroup { PG_GEOMETRY }
    public enum FamilySource { Family }
}

namespace Autodesk.Revit.DB.Structure
{
    public enum StructuralType { Beam, Column }
}

namespace Autodesk.Revit.DB.ExtensibleStorage
{
    public enum AccessLevel { Public }
    public enum ContainerType { Simple, Array, Map }
}
