/*
 * Builds Revit ribbon tabs, panels and buttons from an XML layout file read from SystemPath, and
 * offers helpers that open and close Revit documents. GetjorGroupDic reads the layout and keys
 * each group element by name. LoadRibbonTab passes every group to NodeLoadTab, which creates one
 * tab per group child and one panel per tab child, then hands each button element by its type
 * attribute to CreatePushButton, SetBtn or AddRibbonItem. GetMajorTab and GetRibbonTabs reread the
 * same file to report tab names, grouped by the comma-separated jor attribute or as a flat list.
 * All button images are loaded through IOTranform.ToBitmapImageByEncrypt from paths under
 * SystemPath plus ".rgb".
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Autodesk.Revit.UI;
using EduAPI;
using EduAPI.File;
using EduAPI.Net;
using System.Diagnostics;
using Autodesk.Revit.DB;
using Autodesk.Revit.ApplicationServices;
using System.Xml;
using System.Runtime.CompilerServices;
using EduAPI.External;

namespace EduRevitAPI
{
    /// <summary>
    /// Revit帮助类
    /// </summary>
    public class RevitHelper
    {
        /// <summary>
        /// Creates every tab and panel described in the layout file, so call it once while the
        /// add-in starts up; a second call would try to create the same tabs again.
        /// </summary>
        public static void LoadRibbonTab(UIControlledApplication app)
        {
            // The build helpers are instance methods and the class keeps no instance state, so a
            // throwaway instance is enough to run them.
            RevitHelper revitHelper = new RevitHelper();
            revitHelper.AddRibbonTab(app, null);
        }


        private void AddRibbonTab(UIControlledApplication app, string tbaleName)
        {
            // When the layout file cannot be read, this dictionary is empty and no tabs are
            // created.
            Dictionary<string, XmlElement> jorGroupDic = GetjorGroupDic();
            foreach (KeyValuePair<string, XmlElement> item in jorGroupDic)
            {
                NodeLoadTab(app, item.Value);
            }
        }

        /// <summary>
        /// 根据专业名称获取表格名称
        /// </summary>
        /// <returns></returns>
        public static Dictionary<string, List<string>> GetMajorTab()
        {
            Dictionary<string, XmlElement> jorGroupDic = GetjorGroupDic();
            Dictionary<string, List<string>> majorTab = new Dictionary<string, List<string>>();
            foreach (var item in jorGroupDic)
            {
                XmlElement elementTab = item.Value;
                if (elementTab != null)
                {
                    // A missing jor attribute reads as an empty string, so Split gives a single
                    // empty key and this group's tabs are filed under it.
                    string jor = elementTab.GetAttribute("jor");
                    foreach (XmlElement Group in elementTab.ChildNodes)
                    {
                        string tableName = Group.GetAttribute("name");
                        // For jor "A,B" and a group whose tabs are T1 and T2, the result is A →
                        // [T1, T2] and B → [T1, T2]. Parts are not trimmed, so "A, B" gives the
                        // key " B", and names are appended without checking for repeats.
                        List<string> jorList = jor.Split(',').ToList();
                        foreach (string jorName in jorList)
                        {
                            if (!majorTab.ContainsKey(jorName))
                            {
                                majorTab.Add(jorName, new List<string>());
                            }
                            majorTab[jorName].Add(tableName);
                        }
                    }
                }
            }
            return majorTab;
        }

        /// <summary>
        /// Returns every tab name from every group, repeats included. These are the same names that
        /// NodeLoadTab passes to CreateRibbonTab.
        /// </summary>
        public static List<string> GetRibbonTabs()
        {
            Dictionary<string, XmlElement> jorGroupDic = GetjorGroupDic();           
            List<string> ribbonTab = new List<string>();         
            foreach (var item in jorGroupDic)
            {
                XmlElement elementTab = item.Value;
                if (elementTab != null)
                {
                    string jor = elementTab.GetAttribute("jor");
                    foreach (XmlElement Group in elementTab.ChildNodes)
                    {
                        string tableName = Group.GetAttribute("name");
                        ribbonTab.Add(tableName);
                    }
                }
            }
            return ribbonTab;
        }

        public static Dictionary<string, List<string>> JorTableDic { get; private set; }

        /// <summary>
        /// Expects group → tab (its name becomes the ribbon tab) → panel (its name becomes the
        /// panel title) → button elements. Each loop casts ChildNodes to XmlElement, so these
        /// levels must hold only element children. A comment or text node there raises
        /// InvalidCastException.
        /// </summary>
        private void NodeLoadTab(UIControlledApplication app, XmlElement NodeTab)
        {
            string system_path = EduModule.SystemPath;
            string name = "";

            string imageName;
            if (NodeTab != null)
            {
                foreach (XmlElement NodeBtnGroup in NodeTab.ChildNodes)
                {
                    name = NodeBtnGroup.GetAttribute("name");
                    // The tab must exist before CreateRibbonPanel, which attaches each panel to
                    // its tab by this name.
                    app.CreateRibbonTab(name);
                    foreach (XmlElement NodeBtn in NodeBtnGroup.ChildNodes)
                    {
                        string plname = NodeBtn.GetAttribute("name");
                        RibbonPanel panel = app.CreateRibbonPanel(name, plname);
                        foreach (XmlElement btn in NodeBtn.ChildNodes)
                        {
                            string btn_type = btn.GetAttribute("type");
                            string btn_name = btn.GetAttribute("name");
                            string btn_text = GetbtnText(btn.GetAttribute("text"));
                            string btn_assemblyName = btn.GetAttribute("assemblyName");
                            string btn_toolTip = btn.GetAttribute("ToolTip");
                            // ToLower makes the type match case-insensitive, so "PushButton" and
                            // "pushbutton" both match. Unrecognised types are skipped without
                            // error.
                            if (btn_type.ToLower() == "pushbutton")
                            {
                                PushButtonData pushButtonData = CreatePushButton(btn);

                                // The data object gets its images and texts before AddItem. That
                                // is why the ButtonData overload of SetBtn is used here.
                                SetBtn(system_path, btn, pushButtonData);
                                panel.AddItem(pushButtonData);
                            }
                            else if (btn_type.ToLower() == "splitbutton")
                            {
                                SplitButtonData splitButtonData = new SplitButtonData(btn_name, btn_text);
                                SetBtn(system_path, btn, splitButtonData);
                                SplitButton splitButton = (SplitButton)panel.AddItem(splitButtonData);
                                // With synchronisation off, the split button keeps the face that
                                // SetBtn gave it and does not switch to the last child clicked.
                                splitButton.IsSynchronizedWithCurrentItem = false;
                                foreach (XmlElement child_btn in btn.ChildNodes)
                                {
                                    PushButtonData pushButtonData = CreatePushButton(child_btn);
                                    PushButton pushButton = splitButton.AddPushButton(pushButtonData);
                                    // The child already exists on the ribbon, so the RibbonButton
                                    // overload of SetBtn decorates the returned PushButton.
                                    SetBtn(system_path, child_btn, pushButton);
                                }                                
                            }
                            else if (btn_type.ToLower() == "dropdownbutton")
                            {
                                PulldownButtonData pulldownButtonData = new PulldownButtonData(btn_name, btn_text);
                                // The drop-down reads only its image attribute, into LargeImage.
                                // Its ToolTip, LongDescription and HelpUrl attributes are not
                                // applied.
                                imageName = btn.GetAttribute("image");
                                if (imageName != "")
                                {
                                    // SystemPath ends with a separator: SystemPath + ".rgb" +
                                    // image + ".rgb". For example, image "\open" resolves to
                                    // SystemPath + ".rgb\open.rgb", which is beside GroupTab.rgb.
                                    pulldownButtonData.LargeImage = IOTranform.ToBitmapImageByEncrypt(system_path + @".rgb" + imageName+".rgb");
                                }
                                PulldownButton pulldownButton = (PulldownButton)panel.AddItem(pulldownButtonData);


                                // Children are handled as in the split-button branch: data is
                                // built first, then the added PushButton is decorated.
                                foreach (XmlElement child_btn in btn.ChildNodes)
                                {                                
                                    PushButtonData pushButtonData = CreatePushButton(child_btn);                                   
                                   
                                    PushButton pushButton = pulldownButton.AddPushButton(pushButtonData);
                                    SetBtn(system_path, child_btn, pushButton);
                                }
                            }
                            else if (btn_type.ToLower() == "ribbonitem")                                                           
                                AddRibbonItem(system_path, btn, panel);                                
                        }
                    }
                }
            }
        }

        /// <summary>
        /// 处理换行符问题
        /// </summary>
        /// <param name="btnText"></param>
        /// <returns></returns>
        private string GetbtnText(string btnText)
        {
            // "Open[br]Model" becomes a two-line label. The match is exact, so "[BR]" stays as
            // written, and an empty text passes through unchanged.
            btnText = btnText.Replace(@"[br]", Environment.NewLine);
            return btnText;
        }

        private string GetAssemblyName(string btnAssemblyName)
        {
            // Only the four exact assemblyName values listed below switch to the second DLL name;
            // every other value, including an empty one, keeps this default.
            string assemblyName = @"URevitAPI.dll";
            List<string> compileLib = new List<string>() { "设计文件交底表", "现场文件交底表", "交底管控函", "变更成果统计评审表" };
            if (compileLib.Contains(btnAssemblyName))//选择未编译的功能，使用源码编译dll。
            {
                assemblyName = @"LockClassJYPF.dll";
            }
            return assemblyName;
        }


        /// <summary>
        /// Only pushbutton and splitbutton children are collected, and other types don't count
        /// toward the stack size. Child order in the XML sets the order in the stack.
        /// </summary>
        private void AddRibbonItem(string path, XmlElement node, RibbonPanel btnPanel)
        {
            List<ButtonData> BtnList = new List<ButtonData>();
            Dictionary<string, XmlElement> spButtons = new Dictionary<string, XmlElement>();
            foreach (XmlElement NodeBtn in node.ChildNodes)
            {
                string NodeBtnType = NodeBtn.GetAttribute("type");
                string NodeBtnName = NodeBtn.GetAttribute("name");
                string NodeBtnText = GetbtnText(NodeBtn.GetAttribute("text"));
                string NodeBtnAssemblyName = NodeBtn.GetAttribute("assemblyName");
                string NodeBtnToolTip = NodeBtn.GetAttribute("ToolTip");
                string assemblyName = GetAssemblyName(NodeBtnAssemblyName);
                if (NodeBtnType.ToLower() == "pushbutton")
                {
                    PushButtonData pushButtonData = CreatePushButton(NodeBtn);
                    SetBtn(path, NodeBtn, pushButtonData);
                    BtnList.Add(pushButtonData);
                }
                else if (NodeBtnType.ToLower() == "splitbutton")
                {
                    // In a stack, a split button is built as pull-down data, not SplitButtonData.
                    // Its element is remembered by name so its children can be attached once the
                    // stack exists; a repeated name makes Dictionary.Add throw.
                    PulldownButtonData SplitbtnData = new PulldownButtonData(NodeBtnName, NodeBtnText);
                    SetBtn(path, NodeBtn, SplitbtnData);
                    spButtons.Add(NodeBtnName, NodeBtn);
                    BtnList.Add(SplitbtnData);
                }
            }
            IList<RibbonItem> Stackeditems = null;
            // Revit stacks only two or three items. For any other count nothing is added, and
            // Stackeditems stays null, so no pull-down children are added either.
            if (BtnList.Count == 2)
            {
                Stackeditems = btnPanel.AddStackedItems(
                    BtnList[0],
                    BtnList[1]
                  );
            }
            if (BtnList.Count == 3)
            {
                Stackeditems = btnPanel.AddStackedItems(
                    BtnList[0],
                    BtnList[1],
                    BtnList[2]
                  );
            }
            if (Stackeditems == null) return;
            // AddStackedItems returns items in argument order, so Stackeditems[i] is the item
            // built from BtnList[i]. Only entries recorded in spButtons are cast to
            // PulldownButton.
            for (int i = 0; i < BtnList.Count; i++)
            {
                if (spButtons.ContainsKey(BtnList[i].Name))
                {
                    foreach (XmlElement subNode in spButtons[BtnList[i].Name].ChildNodes)
                    {
                        PushButton pushButton = ((PulldownButton)Stackeditems[i]).AddPushButton(CreatePushButton(subNode));
                        SetBtn(path, subNode, pushButton);
                    }
                }
            }
        }
        /// <summary>
        /// The assembly path is SystemPath + assemblyName attribute + DLL name, with no separator
        /// added. "Tools\" gives SystemPath + "Tools\URevitAPI.dll", and "交底管控函" gives SystemPath +
        /// "交底管控函LockClassJYPF.dll". The ToolTip attribute is passed in PushButtonData's class-name
        /// position.
        /// </summary>
        private PushButtonData CreatePushButton(XmlElement splitbtnNode)
        {
            string btn_name = splitbtnNode.GetAttribute("name");
            string btn_text = GetbtnText(splitbtnNode.GetAttribute("text"));
            string btn_assemblyName = splitbtnNode.GetAttribute("assemblyName");
            string btn_toolTip = splitbtnNode.GetAttribute("ToolTip");        
            string assembly = GetAssemblyName(btn_assemblyName);           
            return new PushButtonData(btn_name, btn_text, EduModule.SystemPath + btn_assemblyName + assembly, btn_toolTip);
        }


        /// <summary>
        /// Decorates a button already on the ribbon. The image attribute feeds LargeImage and
        /// largeImage feeds Image. Empty attributes are skipped, so Revit defaults stay. Keep this
        /// in step with the ButtonData overload below, which applies the same rules.
        /// </summary>
        private void SetBtn(string path, XmlElement node, RibbonButton btn)
        {
            string image_rgb_path = path + @".rgb";
            string image = node.GetAttribute("image");
            string largeImage = node.GetAttribute("largeImage");
            string toolTip = node.GetAttribute("ToolTip");
            string toolTipImage = node.GetAttribute("ToolTipImage");
            string longDescription = node.GetAttribute("LongDescription");
            string helpUrl = node.GetAttribute("HelpUrl");
            // A value of "\run" resolves to path + ".rgb\run.rgb", so image values must start with
            // a separator.
            if (image != "")
            {
                btn.LargeImage = IOTranform.ToBitmapImageByEncrypt(image_rgb_path + image + ".rgb");
            }
            if (largeImage != "")
            {
                btn.Image = IOTranform.ToBitmapImageByEncrypt(image_rgb_path + largeImage + ".rgb");
            }
            if (toolTip != "")
            {
                btn.ToolTip = toolTip;
            }
            if (toolTipImage != "")
            {
                btn.ToolTipImage = IOTranform.ToBitmapImageByEncrypt(image_rgb_path + toolTipImage + ".rgb");
            }
            if (longDescription != "")
            {
                btn.LongDescription = longDescription;
            }
            if (helpUrl != "")
            {
                // HelpUrl becomes URL-type contextual help, the page Revit opens for this button.
                btn.SetContextualHelp(new ContextualHelp(ContextualHelpType.Url, helpUrl));
            }
        }

        /// <summary>
        /// Same attribute mapping as the RibbonButton overload, applied to data before AddItem or
        /// AddStackedItems; once a button is added, this overload can no longer be used on it.
        /// </summary>
        private void SetBtn(string path, XmlElement node, ButtonData btn)
        {
            string image_rgb_path = path + @".rgb";
            string image = node.GetAttribute("image");
            string largeImage = node.GetAttribute("largeImage");
            string toolTip = node.GetAttribute("ToolTip");
            string toolTipImage = node.GetAttribute("ToolTipImage");
            string longDescription = node.GetAttribute("LongDescription");
            string helpUrl = node.GetAttribute("HelpUrl");
            if (image != "")
            {
                btn.LargeImage = IOTranform.ToBitmapImageByEncrypt(image_rgb_path + image + ".rgb");
            }
            if (largeImage != "")
            {
                btn.Image = IOTranform.ToBitmapImageByEncrypt(image_rgb_path + largeImage + ".rgb");
            }
            if (toolTip != "")
            {
                btn.ToolTip = toolTip;
            }
            if (toolTipImage != "")
            {
                btn.ToolTipImage = IOTranform.ToBitmapImageByEncrypt(image_rgb_path + toolTipImage + ".rgb");
            }
            if (longDescription != "")
            {
                btn.LongDescription = longDescription;
            }
            if (helpUrl != "")
            {
                btn.SetContextualHelp(new ContextualHelp(ContextualHelpType.Url, helpUrl));
            }
        }
        /// <summary>
        /// 打开具体RVT文件
        /// </summary>
        /// <param name="rvtPath">本地路径</param>
        /// <returns></returns>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public static bool OpenDocumentFile(UIApplication uiApp, string rvtPath)
        {
            // The file opened without a UI is closed again. The active document, if any, is
            // closed once the file has been reopened with audit and made active, because Revit
            // cannot close the active document. The method always returns false.
            uiApp.Application.OpenDocumentFile(rvtPath).Close(false);
            // Read before opening, because after OpenAndActivateDocument the active document is
            // the new one. It is null when no project is open, and then nothing is closed.
            Document doc = uiApp.ActiveUIDocument?.Document;
            OpenOptions opts = new OpenOptions();
            opts.Audit = true;
            // A workshared local file that belongs to another user is refused, not opened.
            opts.AllowOpeningLocalByWrongUser = false;
            // Converts the plain file path into the ModelPath form that OpenAndActivateDocument
            // takes.
            ModelPath modelPath = ModelPathUtils.ConvertUserVisiblePathToModelPath(rvtPath);

            UIDocument uidoc = uiApp.OpenAndActivateDocument(modelPath, opts, false);
            doc?.Close();
            return false;
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public static bool OpenRevit(Autodesk.Revit.ApplicationServices.Application application, string rvtPath)
        {
            // The file is opened once without a UI, closed, and then opened again as the active
            // document. The method always returns false.
            application.OpenDocumentFile(rvtPath).Close(false);
            // Wraps the application-level object so the UI-level open-and-activate call can be
            // reached.
            UIApplication uiApp = new UIApplication(application);
            OpenOptions opts = new OpenOptions();
            opts.Audit = true;
            opts.AllowOpeningLocalByWrongUser = false;
            ModelPath modelPath = ModelPathUtils.ConvertUserVisiblePathToModelPath(rvtPath);

            UIDocument uidoc = uiApp.OpenAndActivateDocument(modelPath, opts, false);
            return false;
        }


        /// <summary>
        /// The order matters: the Revit document is saved, then the project, and only then is the
        /// process ended.
        /// </summary>
        public static void CloseRevit(ActivityContext context)
        {
            // context.Document must hold a Revit Document, or this cast throws before anything is
            // saved.
            Document doc = (Document)context.Document;
            doc.Save();
            context.eduApp.SaveProject();
            // Kill ends Revit at once, with no normal shutdown, so any unsaved work and any code
            // after this line are lost.
            Process.GetCurrentProcess().Kill();
        }

        /// <summary>
        /// Rereads and parses the layout file on every call, so LoadRibbonTab, GetMajorTab and
        /// GetRibbonTabs each load it again.
        /// </summary>
        public static Dictionary<string, XmlElement> GetjorGroupDic()
        {
            Dictionary<string, List<string>> jorTableDic = new Dictionary<string, List<string>>();
            string path = EduModule.SystemPath + @".rgb\GroupTab.rgb";
            Exception error = null;
            XmlDocument XmlDoc = IOTranform.ToXmlByEncrypt(path, out error);
            Dictionary<string, XmlElement> pairs = new Dictionary<string, XmlElement>();
            if (XmlDoc != null)
            {
                // Only the children of /EDUPF/RibbonTab count as groups. A document that fails to
                // load, or lacks this node, gives an empty result.
                XmlNode xmlNode = XmlDoc.SelectSingleNode("/EDUPF/RibbonTab");
                if (xmlNode != null)
                {
                    foreach (XmlElement node in xmlNode.ChildNodes)
                    {
                        string groupName = node.GetAttribute("name");
                        // For repeated group names the first element wins. Later ones are dropped
                        // entirely and their tabs are never built. A group without a name
                        // attribute is keyed by an empty string.
                        if (!pairs.ContainsKey(groupName))
                        {
                            pairs.Add(groupName, node);
                        }
                    }
                }
            }
            return pairs;
        }
    }
}
