using System;
using System.Collections.Generic;
using Autodesk.Revit.DB;

/// <summary>
/// This updater removes any newly added Revit link whose linked model is not the permitted temp
/// file.
/// </summary>
public class RevitLinkInstanceUpdate : IUpdater
{

    static AddInId m_appId = null;
    public static bool IsDemens = false;
    public XYZ ppoint;
    /// <summary>
    /// Allows to get the UpdaterId from elsewhere in the code
    /// </summary>
    static UpdaterId m_updaterId;
    public static RevitLinkInstanceUpdate elementUpdater = null;

    public static List<ElementId> DelElements = new List<ElementId>();
    /// <summary>
    /// There is a single static updater instance, created once from OnStartup.
    /// </summary>
    public static void RegisterUpdater(AddInId Id)
    {
        elementUpdater = new RevitLinkInstanceUpdate(Id);
        // 注册与刚才创建DocumentChangedEvent比较，它只能注册再有文档打开的情况进行，
        // 它可以再没有文档打开的情况下进行注册。
        UpdaterRegistry.RegisterUpdater(elementUpdater, false);
        ElementFilter filter = new ElementClassFilter(typeof(RevitLinkInstance));
        List<ElementFilter> elementFilters = new List<ElementFilter>() { filter };
        ElementFilter logicalOrfilter = new LogicalOrFilter(elementFilters);
        // The trigger fires only on additions of RevitLinkInstance elements. Edits and deletions
        // do not call Execute.
        UpdaterRegistry.AddTrigger(elementUpdater.GetUpdaterId(), logicalOrfilter, Element.GetChangeTypeElementAddition());
    }

    public RevitLinkInstanceUpdate(AddInId id)
    {
        m_appId = id;
        // This fixed GUID identifies the updater. Changing it makes Revit treat the updater as a
        // different one.
        m_updaterId = new UpdaterId(m_appId, new Guid("FBFBF6B2-4C06-42d4-70C4-D1B4EB592EFF"));
    }

    public void Execute(UpdaterData data)
    {
        // The method returns unless the document's active add-in has the same GUID as the one
        // stored at registration.
        if (data.GetDocument().Application.ActiveAddInId.GetGUID() != m_appId.GetGUID())
            return;

        ICollection<ElementId> addIds = data.GetAddedElementIds();
        if (addIds.Count == 0)
            return;
        Document doc = data.GetDocument();
        foreach (var item in addIds)
        {
            RevitLinkInstance instance = doc.GetElement(item) as RevitLinkInstance;
            // An instance is gone when an earlier one of the same link took its type with it.
            if (instance == null)
                continue;
            // A link whose model is not loaded has no link document: it is not the temp file.
            Document pLinkDoc = instance.GetLinkDocument();
            if (pLinkDoc?.PathName != EduAPI.EduModule.SystemPath + "Data\\tempRvt.rvt")
            {
                System.Windows.Forms.MessageBox.Show("正在使用考试系统，无法链接Revit模型！", "提示");
                // Both the instance and its link type are deleted, so the linked model does not
                // stay loaded in the project.
                DelDoc(doc,instance,instance.GetTypeId()); 
            }
            
        }
     }


    public void DelDoc(Document mdoc, RevitLinkInstance pInstanceElement, ElementId linkType)
    {
        if (pInstanceElement != null && mdoc.GetElement(pInstanceElement.Id) != null)
        {
            mdoc.Delete(pInstanceElement.Id);

        }
        // The type is deleted only if it still exists, so a second call for the same link does
        // nothing.
        if (linkType != null && mdoc.GetElement(linkType) != null)
        {
            mdoc.Delete(linkType);
        }
        // The document is regenerated inside the updater's transaction, after the deletions.
        mdoc.Regenerate();
    }
    public UpdaterId GetUpdaterId()
    {
        return m_updaterId;
    }

    /// <summary>
    /// Indicate the priority of this updater
    /// </summary>
    /// <returns>An easy to understand ChangePriority variable</returns>
    public ChangePriority GetChangePriority()
    {
        return ChangePriority.FamilySymbolsNamesPatternsLinks;
    }

    /// <summary>
    /// Name of this updater
    /// </summary>
    /// <returns>Name of this updater</returns>
    public string GetUpdaterName()
    {
        return "Lane Updater";
    }

    /// <summary>
    /// Indicate the verbose discription
    /// </summary>
    /// <returns>The verbose discription string</returns>
    public string GetAdditionalInformation()
    {
        return "车道绘制";
    }
}
