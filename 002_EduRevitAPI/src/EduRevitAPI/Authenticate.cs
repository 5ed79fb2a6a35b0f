/*
 * Runs as a Revit external command that initialises the lock check, calls AllLoginClass.IsLogin
 * only when SWSLLockClass.IsOnLine reports false, then shows the UserInfo dialog modally. The keys
 * of the dialog's PermissionMajorType map go to SetEnabledTab, which sorts the ribbon item names
 * of every major tab into enabled and disabled sets.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Forms;
using Autodesk.Revit.Attributes;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using EduAPI.Net;
using LockClass;
using RevitLib;
namespace EduRevitAPI
{
    [Regeneration(RegenerationOption.Manual)]
    [Transaction(TransactionMode.Manual)]
    [Journaling(JournalingMode.UsingCommandData)]
    public class Authenticate : IExternalCommand
    {
        public Result Execute(ExternalCommandData commandData, ref string message, ElementSet elements)
        {
            SWSLLockClass.InitValidate();
            if (!SWSLLockClass.IsOnLine())
            {
                AllLoginClass.IsLogin();
            }
            var userInfo = new UserInfo();
            userInfo.ShowDialog();
            // An empty permission map only shows a message, and SetEnabledTab still runs, so every
            // item from the major-tab map ends up disabled.
            if (userInfo.PermissionMajorType.Count == 0)
            {
                MessageBoxEx.Show(CommonHelper.GetLngValue(406));
            }
            SetEnabledTab(userInfo.PermissionMajorType.Keys.ToList());
            return Result.Succeeded;
        }


        public static void SetEnabledTab(List<string> stringList1)
        {
            List<string> projectTabs = new List<string>(),
                         noTabs = new List<string>();

            var majorTab = RevitHelper.GetMajorTab();
            foreach (var item in majorTab)
            {
                if (stringList1.Contains(item.Key))
                {
                    projectTabs.AddRange(item.Value);
                }
                else
                {
                    noTabs.AddRange(item.Value);
                }
            }
            // Names also listed under a permitted major type stay enabled. The i-- rechecks the
            // slot after RemoveAt shifts items left, so noTabs [A,B,B] with projectTabs [B]
            // becomes [A].
            for(int i=0;i<noTabs.Count;i++)
            {
                if (projectTabs.Contains(noTabs[i]))
                {
                    noTabs.RemoveAt(i);
                    i--;
                }
            }
            RevitClass.IsEnabledRibbonItem(true, projectTabs);
            RevitClass.IsEnabledRibbonItem(false, noTabs);
        }
    }
}
