/*
 * Base for Revit external commands: Revit's Execute initializes shared EduRevitApi state, lets
 * teacher sessions run only if the plugin check passes, then calls the subclass's abstract Execute
 * with the EduApplication. Subclass exceptions are shown in a message box. Helpers locate an open
 * form by name, trim the ribbon tab name and give the Revit main window as a dialog owner.
 */
using Autodesk.Revit.Attributes;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using EduAPI;
using EduAPI.DB;
using EduAPI.Net;
using EduRevitAPI;
using LockClass;
using RevitLib;
using System;
using System.Diagnostics;
using System.Windows.Forms;

[TransactionAttribute(TransactionMode.Manual)]
[RegenerationAttribute(RegenerationOption.Manual)]
[JournalingAttribute(JournalingMode.NoCommandData)]
public abstract class RevitConmmadBase : IExternalCommand
{
    ExternalCommandData commandData;

    public abstract void Execute(ExternalCommandData commandData,EduApplication eduApp);

    public Result Execute(ExternalCommandData commandData, ref string message, ElementSet elements)
    {
        EduRevitApi.Init(commandData);
        EduApplication eduApp = EduModule.EduApp;
        // For teachers, a false Item1 from the check stops the command with Failed before the
        // subclass runs.
        if (eduApp.SrcPathInfo.IsTeacher)
        {
            if (!SWSLLockClass.IsCheckMajor(SpecialtyProductEnum.RevitPlugins).Item1)
            {
                MessageBoxEx.Show(typeof(RevitConmmadBase).Name + "未找到所授权的专业模块！");
                return Result.Failed;
            }
        }
        this.commandData = commandData;
        try
        {
            Execute(commandData,eduApp);
        }
        catch (Exception ex)
        {
            MessageBox.Show(ex.Message + ex.StackTrace);
        }
        // Reached even after a caught exception, so Revit sees success.
        return Result.Succeeded;
    }
    /// <summary>
    /// 获取当前的活动选项卡的名
    /// </summary>
    /// <returns></returns>
    protected string GetActivtyTabName()
    {
        string tab = RevitClass.GetRibbonTabName();
        // Keeps the text before the first hyphen: "Arch-Edit" gives "Arch"; with no hyphen, index
        // is -1 and Substring throws.
        int index = tab.IndexOf("-");
        return tab.Substring(0, index);
    }
    /// <summary>
    /// 判断指定的窗体名称是否已经打开
    /// </summary>
    /// <param name="ofrm">检查窗体的实例名称</param>
    /// <returns></returns>
    protected bool IsFormOpen(System.Windows.Forms.Form ofrm)
    {
        bool isOpen = false;
        foreach (System.Windows.Forms.Form frm in System.Windows.Forms.Application.OpenForms)
        {
            // Forms are matched by Name only, and the found form is restored to normal size.
            if (frm.Name == ofrm.Name)
            {
                frm.WindowState = FormWindowState.Normal;
                isOpen = true;
                break;
            }
        }
        return isOpen;
    }
    /// <summary>
    /// 获取revit窗口
    /// </summary>
    /// <returns></returns>
    protected IWin32Window GetHandle()
    {
        return new MyHander();
    }
}

public class MyHander : IWin32Window
{
    public IntPtr Handle { get { return Process.GetCurrentProcess().MainWindowHandle; } }
}
