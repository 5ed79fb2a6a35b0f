/*
 * Static helpers for a desktop tool that installs the CxTools add-in into Revit.
 * GetSoftwareSupportRevitVersions reads the supported Revit years from CxTools subfolders, and
 * DeleteAddin and VerifyRevitVersion work from that list. CopyAddin moves matching plugin files
 * aside and writes a manifest that points at CxTools.dll. Other members register a file
 * association, detect a second instance through a file that OpenSoft keeps open, read a Revit year
 * from a zip header or a project file, and build numbered file names. Shared state is the cached
 * version string and the static reader, so IsOpenSoft must run before OpenSoft.
 */
using EduAPI.Core;
using Microsoft.Win32;
using Newtonsoft.Json.Linq;
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Text.RegularExpressions;
using System.IO;
using System.Diagnostics;
using Path = System.IO.Path;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;
using System.Reflection;
using System.Windows.Forms;
using System.IO.Packaging;
namespace EduAPI.Net
{
  using File = System.IO.File;
  public static class AppHepler
  {
    /// <summary>
    /// Cached result of GetWorkPlaceVersion; it stays null until a read returns a version.
    /// </summary>
    private static string workVersion = null;
    /// <summary>
    /// OpenSoft opens this reader and keeps it here, so the file it reads stays open for the life
    /// of the process; IsOpenSoft relies on that open handle.
    /// </summary>
    private static StreamReader sr;
    /// <summary>
    /// Reads the file version once, from CxSoul.exe or, when that is absent, from WorkPlace.exe,
    /// and returns the cached text on later calls.
    /// </summary>
    [MethodImpl(MethodImplOptions.NoInlining)]
    public static string GetWorkPlaceVersion()
    {
      if (workVersion == null)
      {


        string filePath = EduModule.SystemPath + "\\CxSoul.exe";
        if (!File.Exists(filePath))
        {
          filePath = EduModule.SystemPath + "\\WorkPlace.exe";
        }

        FileVersionInfo fileVersion = FileVersionInfo.GetVersionInfo(filePath);

        // If the executable has no version resource, FileVersion is null, so the cache stays empty
        // and the next call reads the file again.
        workVersion = fileVersion.FileVersion;
      }


      return workVersion;
    }

    /// <summary>
    /// Sets the form's icon from the icon file under imgs in the system folder;
    /// ExtractAssociatedIcon throws if that file does not exist.
    /// </summary>
    [MethodImpl(MethodImplOptions.NoInlining)]
    public static void SettingForm(Form form)
    {
      form.Icon = System.Drawing.Icon.ExtractAssociatedIcon(EduModule.SystemPath + "\\imgs\\raldaza.ico");
    }

    /// <summary>
    /// Looks for an open form with the same Name as ofrm, not the same instance, so another
    /// instance of the same form is also found; with showHideForm the first match is restored to
    /// normal size.
    /// </summary>
    [MethodImpl(MethodImplOptions.NoInlining)]
    public static bool IsFormOpen(Form ofrm, bool showHideForm = false)
    {
      bool isFormOpen = false;
      foreach (Form frm in Application.OpenForms)
      {
        if (frm.Name == ofrm.Name)
        {
          if (showHideForm)
          {
            frm.WindowState = FormWindowState.Normal;
          }
          isFormOpen = true;
          break;
        }
      }
      return isFormOpen;
    }

    /// <summary>
    /// Records aimpath as saveDir in config\Path.ini through TextLoader and, for .rfa files, keeps
    /// it at the head of the addPath list with no duplicates.
    /// </summary>
    [MethodImpl(MethodImplOptions.NoInlining)]
    public static void AddIniPath(string aimpath)
    {

      string path = EduModule.SystemPath + "\\config\\Path.ini";
      TextLoader textLoader = TextLoader.CreateByPath(path);
      textLoader.SetParam("saveDir", aimpath);

      string extension = Path.GetExtension(aimpath);
      // The extension test is case-sensitive, so a .RFA path skips the list. Example: addPath [b,
      // a, c] with aimpath a becomes [a, b, c].
      if (extension == ".rfa")
      {
        List<string> addPaths = textLoader.GetParams("addPath");
        for (int i = 0; i < addPaths.Count; i++)
        {
          if (addPaths[i] == aimpath)
          {
            addPaths.RemoveAt(i);
            // Stepping i back after a removal makes the loop check the item that moved into slot
            // i.
            i--;
          }
        }
        addPaths.Insert(0, aimpath);
        textLoader.SetParams("addPath", addPaths);
      }
    }

    /// <summary>
    /// Removes the CxTools.addin manifest from the machine-wide add-in folder of each supported
    /// Revit year; years without one are skipped.
    /// </summary>
    [MethodImpl(MethodImplOptions.NoInlining)]
    public static void DeleteAddin()
    {
      List<int> softwareSupportRevitVersions = GetSoftwareSupportRevitVersions();
      string addinsFolder = "C:\\ProgramData\\Autodesk\\Revit\\Addins\\";
      for (int i = 0; i < softwareSupportRevitVersions.Count; i++)
      {
        string manifestPath = addinsFolder + softwareSupportRevitVersions[i].ToString() + "\\CxTools.addin";


        if (!File.Exists(manifestPath))
        {
          continue;
        }

        File.Delete(manifestPath);
      }
    }

    /// <summary>
    /// Copies every file from CxTools_&lt;VersionNumber&gt;\CxTools, and then from
    /// CxTools_&lt;VersionNumber&gt; itself, into the system folder, overwriting existing files.
    /// </summary>
    [MethodImpl(MethodImplOptions.NoInlining)]
    public static void Copydll(string VersionNumber)
    {
      string systemPath = EduModule.SystemPath;

      // 获取主源目录的完整路径
      string sourceFolder = systemPath + "CxTools_" + VersionNumber;

      // 获取子目录下所有文件和主目录下所有文件
      List<string> allFiles = Directory.GetFiles(sourceFolder + "\\CxTools").ToList();
      // Top-level files are copied after the subfolder files, so when both hold the same name, the
      // top-level copy is the one left in the system folder.
      allFiles.AddRange(Directory.GetFiles(sourceFolder));

      // 如果获取到了文件列表
      if (allFiles != null)
      {
        // 遍历所有文件
        for (int i = 0; i < allFiles.Count; i++)
        {
          // 如果文件存在
          if (File.Exists(allFiles[i]))
          {
            // 获取文件名
            string filename = Path.GetFileName(allFiles[i]);
            // 复制文件到目标目录
            File.Copy(allFiles[i], systemPath + filename, true);
          }
        }
      }
    }

    /// <summary>
    /// Moves files at the top of dirpath into the autozvplugindlls subfolder when their full path
    /// contains both the AutoZV header text and any name listed in config\chenxifiles.txt.
    /// </summary>
    [MethodImpl(MethodImplOptions.NoInlining)]
    private static void OnlyLoadRaldaZa(string dirpath)
    {
      string autozv_path = dirpath + "\\autozvplugindlls";

      // CreateDirectory also creates dirpath when it is missing, so the GetFiles call below does
      // not fail on an absent add-in folder.
      if (!Directory.Exists(autozv_path))
        Directory.CreateDirectory(autozv_path);
      // 获取所有需要特别排除的文件名
      string[] raldaZaFileList = File.ReadAllLines(EduModule.SystemPath + "\\config\\chenxifiles.txt");

      // 获取 dirpath 文件夹下的所有文件。
      string[] files = Directory.GetFiles(dirpath);

      // 遍历所有文件。
      foreach (string file in files)
      {
        if (file.Contains(IDC.IDC_AutoZV_plugin_HEADER))
        {
          bool needReMove = false;
          // 遍历需要特别排除的文件列表。
          foreach (string fileInList in raldaZaFileList)
          {
            // 如果文件名包含需要特别排除的文件名。
            if (file.Contains(fileInList))
            {
              needReMove = true;
              break;
            }
          }

          if (needReMove)
          {
            // When a file with that name is already in the subfolder, the original is deleted
            // instead of moved, since File.Move fails on an existing target.
            FileInfo fileInfo = new FileInfo(file.Replace(dirpath, autozv_path));
            if (fileInfo.Exists)
              File.Delete(file);
            else
              File.Move(file, file.Replace(dirpath, autozv_path));
          }
        }
      }
    }

    /// <summary>
    /// Installs the manifest for one Revit year; with onlyCxSoft it first sorts matching files
    /// aside in both the ProgramData and the roaming add-in folders of that year.
    /// </summary>
    [MethodImpl(MethodImplOptions.NoInlining)]
    public static void CopyAddin(int revitbb, bool onlyCxSoft = true)
    {
      string dirpath = "C:\\ProgramData\\Autodesk\\Revit\\Addins\\" + revitbb.ToString();
      string aimpath;
      if (onlyCxSoft)
      {
        // 移出默认插件目录中的相关文件
        OnlyLoadRaldaZa(dirpath);
        // roaming插件目录
        string roaming = Environment.GetEnvironmentVariable("appdata");
        string roamingDirpath = roaming + @"\Autodesk\Revit\Addins\" + revitbb.ToString();
        OnlyLoadRaldaZa(roamingDirpath);
      }

      // When onlyCxSoft is false, nothing here creates dirpath, so that folder must already exist
      // for the manifest write to succeed.
      string path = dirpath + "\\CxTools.addin";

      aimpath = EduModule.SystemPath + "\\CxTools.dll";

      Writeaddin(path, aimpath);
    }

    /// <summary>
    /// Writes a Revit add-in manifest that registers an Application add-in with a fixed entry class
    /// and AddInId, loaded from assemblyPath; an existing file is overwritten.
    /// </summary>
    [MethodImpl(MethodImplOptions.NoInlining)]
    private static void Writeaddin(string manifestPath, string assemblyPath)
    {
      ArrayList arrayList = new ArrayList();
      arrayList.Add("<?xml version=\"1.0\" encoding=\"utf-8\"?>");
      arrayList.Add("<RevitAddIns>");
      arrayList.Add("<AddIn Type = \"Application\" >");
      arrayList.Add("<Name>CxTools</Name>");
      arrayList.Add("<Assembly>" + System.Security.SecurityElement.Escape(assemblyPath) + "</Assembly>");
      arrayList.Add("<FullClassName>CxTools.Cance.LoadConfig.App</FullClassName>");
      arrayList.Add("<AddInId>EDD6CE0B-ADA2-415F-9229-2652C95CF131</AddInId>");
      arrayList.Add("<VendorId>TALVONIX</VendorId>");
      arrayList.Add("<VendorDescription>https://www.raldaza.example/</VendorDescription>");
      arrayList.Add("</AddIn>");
      arrayList.Add("</RevitAddIns>");
      // The assembly path is escaped, so a path containing '<' or '&' still yields valid XML.
      File.WriteAllLines(manifestPath, arrayList.Cast<string>().ToList());
    }

    /// <summary>
    /// 注册启动文件的扩展名
    /// </summary>
    /// <param name="postfix">.后缀名</param>      
    /// <param name="startUpPath">工作空间启动器地址</param>
    [MethodImpl(MethodImplOptions.NoInlining)]
    public static void RegistryStartupFile(string postfix, string icoPath, string startUpPath)
    {
      // Example: postfix .abc sets the default value of HKEY_CLASSES_ROOT\.abc to .abcfile, and
      // the icon and open command go under HKEY_CLASSES_ROOT\.abcfile.
      string name = postfix + "file";
      // 注册表 HKEY_CLASSES_ROOT的子项数据的设置与创建
      RegistryKey root = Registry.ClassesRoot.CreateSubKey(postfix);
      // 创建名值对的新项 ,这个名值对的名字默认为空

      root.SetValue("", name, RegistryValueKind.String);
      root.Close();

      // needChange tracks only the icon and the open command; the extension's own default value is
      // rewritten on every call without counting as a change.
      bool needChange = false;
      using (RegistryKey rootname = Registry.ClassesRoot.CreateSubKey(name))
      {
        // 创建一个一级子项DefaultIcon
        RegistryKey iconKey = rootname.CreateSubKey("DefaultIcon");
        // 创建名值对的新项 ,这个名值对的名字默认为空
        string currentIcon = (string)iconKey.GetValue("");
        if (currentIcon == null || currentIcon != icoPath)
        {
          iconKey.SetValue("", icoPath);
          needChange = true;
        }
        iconKey.Close();

        // 当前文件的打开方式
        string openCommand = startUpPath + Convert.ToString(167);
        // 创建一个一级子项 修改shell-open-command方式
        RegistryKey onlyOpenCommandKey = rootname.CreateSubKey("shell\\open\\command");
        object cmd = onlyOpenCommandKey.GetValue("");
        // The command is startUpPath followed directly by the text 167, with no separator; it is
        // stored as ExpandString, so %VAR% references in it expand when read.
        if (cmd == null || cmd.ToString() != openCommand)
        {
          // 创建名值对的新项 ,这个名值对的名字默认为空
          onlyOpenCommandKey.SetValue("", openCommand, RegistryValueKind.ExpandString);
          needChange = true;
        }
        onlyOpenCommandKey.Close();
      }

      // The shell is notified only when a value was actually written, so repeated calls with the
      // same inputs cause no refresh.
      if (needChange)
        ChangeNotify();
    }

    [MethodImpl(MethodImplOptions.NoInlining)]
    private static void ChangeNotify()
    {
      // Standard shell32 flags: the association-changed event, plus FLUSH so the call returns only
      // after the shell has handled it, letting Explorer refresh icons.
      uint SHCNE_ASSOCCHANGED = 0x08000000;
      uint SHCNF_FLUSH = 0x00001000;
      SHChangeNotify(SHCNE_ASSOCCHANGED, SHCNF_FLUSH, IntPtr.Zero, IntPtr.Zero);
    }
    [DllImport("shell32.dll", CharSet = CharSet.Auto, SetLastError = true)]
    private static extern void SHChangeNotify(uint wEventId, uint uFlags, IntPtr dwItem1, IntPtr dwItem2);

    /// <summary>
    /// Returns true when the time-frame file cannot be rewritten, which happens while a reader
    /// opened by OpenSoft holds it; if this process has already called OpenSoft, its own handle
    /// makes the result true.
    /// </summary>
    [MethodImpl(MethodImplOptions.NoInlining)]
    public static bool IsOpenSoft()
    {
      string file;
      string folderPath;
      try
      {
        // The same file that OpenSoft holds open in the system folder.
        file = EduModule.SystemPath + "\\config\\raldaZaWorkPlaceTimeFrame.txt";
        if (!File.Exists(file))
        {
          folderPath = Path.GetDirectoryName(file);
          Directory.CreateDirectory(folderPath);
          // A missing file means nothing is holding it, so the file is created with 0 and the
          // check reports false.
          File.WriteAllText(file, "0");
          return false;
        }
        string[] contents = { "0" };
        File.WriteAllLines(file, contents, Encoding.Unicode);
      }
      catch
      {
        // Any failure counts as open, including lack of write permission on the config folder.
        return true;
      }

      return false;
    }

    /// <summary>
    /// Opens a reader on the time-frame file and keeps it in sr without closing it, which blocks
    /// writes by other processes and makes their IsOpenSoft return true.
    /// </summary>
    [MethodImpl(MethodImplOptions.NoInlining)]
    public static void OpenSoft()
    {
      string file = EduModule.SystemPath + "\\config\\raldaZaWorkPlaceTimeFrame.txt";
      if (!File.Exists(file))
      {
        // AppendAllText needs the config folder to exist; IsOpenSoft creates it, so calling that
        // first covers a fresh install.
        File.AppendAllText(file, "0");
      }
      sr = new StreamReader(file, Encoding.Default);
    }


    [MethodImpl(MethodImplOptions.NoInlining)]
    public static int GetRevitVersionByZip(string zipPath)
    {
      EduXmlHeaderInfo xmlHeaderInfo = CreateByZipPath(zipPath);
      // 0 means the archive is missing or has no Header.emthd entry.
      if (xmlHeaderInfo == null) return 0;
      return xmlHeaderInfo.RevitVersion;
    }

    [MethodImpl(MethodImplOptions.NoInlining)]
    private static EduXmlHeaderInfo CreateByZipPath(string zipPath)
    {
      if (!File.Exists(zipPath)) return null;
      // The archive is only read here, so it is opened in Read mode, which needs no write access.
      using (System.IO.Compression.ZipArchive archive = System.IO.Compression.ZipFile.Open(zipPath, System.IO.Compression.ZipArchiveMode.Read))
      {
        var entry = archive.GetEntry("Header.emthd");
        if (entry != null)
        {
          // A Read-mode entry stream cannot seek, so it is copied into memory for the reader.
          var stream = new MemoryStream();
          entry.Open().CopyTo(stream);
          return XmlSerialize.DeSerialize<EduXmlHeaderInfo>(stream);
        }
      }
      return null;
    }

    /// <summary>
    /// Reads the BasicFileInfo stream of a .rvt or .rte structured-storage file, decodes it as
    /// UTF-16 and maps the Revit year text in it to an RvtStartupPath value, or to an empty string
    /// when no year from 2016 to 2025 is found.
    /// </summary>
    [MethodImpl(MethodImplOptions.NoInlining)]
    public static string GetRevitVersionByRvtFile(string rvtFilePath)
    {
      //文件扩展名为.rte或.rvt的格式以结构化存储格式，StorageRoot
      //文件扩展名为 .rfa的族文件是以OPC的包格式:Packaging
      StorageInfo root = InvokeStorageRootMethod(rvtFilePath);
      StreamInfo streamInfo = root.GetStreamInfo("BasicFileInfo");
      Stream bfiStream = streamInfo.GetStream(FileMode.Open, FileAccess.Read);
      byte[] bfiBuffer = new byte[bfiStream.Length + 1];
      bfiStream.Read(bfiBuffer, 0, bfiBuffer.Length);
      // StorageRoot.Close is not public, so it is found and invoked by reflection to release the
      // file.
      MethodInfo mi = root.GetType().GetMethod("Close", BindingFlags.Instance
        | BindingFlags.Static | BindingFlags.Public | BindingFlags.NonPublic | BindingFlags.InvokeMethod);
      object[] param = new object[0];
      mi.Invoke(root, param);
      string bfi = Encoding.Unicode.GetString(bfiBuffer);
      return GetVersion(bfi);
    }


    /// <summary>
    /// StorageRoot is internal to the assembly that defines StorageInfo, so the type is looked up
    /// by name and its static Create(path, Open, Read, Read sharing) is invoked by reflection; a
    /// missing type throws rather than returning null.
    /// </summary>
    [MethodImpl(MethodImplOptions.NoInlining)]
    private static StorageInfo InvokeStorageRootMethod(string filePath)
    {
      System.Type type = typeof(StorageInfo).Assembly.GetType("System.IO.Packaging.StorageRoot", true, false);
      List<object> param = new List<object>();
      param.Add(filePath);
      param.Add(FileMode.Open);
      param.Add(FileAccess.Read);
      param.Add(FileShare.Read);
      return (StorageInfo)type.InvokeMember("Create", BindingFlags.Instance | BindingFlags.Static | BindingFlags.Public | BindingFlags.NonPublic | BindingFlags.InvokeMethod, null, null, param.ToArray());
    }
    //根据 BasicFileInfo的内容获取对应的的revit版本
    [MethodImpl(MethodImplOptions.NoInlining)]
    private static string GetVersion(string str)
    {
      // Years are tested in ascending order and the first match wins, so text mentioning both 2019
      // and 2020 gives the 2019 value.
      if (str.Contains("Autodesk Revit 2016"))
      {
        return RvtStartupPath.Revit2016;
      }
      else if (str.Contains("Autodesk Revit 2017"))
      {
        return RvtStartupPath.Revit2017;
      }
      else if (str.Contains("Autodesk Revit 2018"))
      {
        return RvtStartupPath.Revit2018;
      }
      else if (str.Contains("Autodesk Revit 2019"))
      {
        return RvtStartupPath.Revit2019;
      }
      else if (str.Contains("Autodesk Revit 2020"))
      {
        return RvtStartupPath.Revit2020;
      }
      else if (str.Contains("Autodesk Revit 2021"))
      {
        return RvtStartupPath.Revit2021;
      }
      else if (str.Contains("Autodesk Revit 2022"))
      {
        return RvtStartupPath.Revit2022;
      }
      else if (str.Contains("Autodesk Revit 2023"))
      {
        return RvtStartupPath.Revit2023;
      }
      else if (str.Contains("Autodesk Revit 2024"))
      {
        return RvtStartupPath.Revit2024;
      }
      else if (str.Contains("Autodesk Revit 2025"))
      {
        return RvtStartupPath.Revit2025;
      }
      else
      {
        return "";
      }
    }

    /// <summary>
    /// 检查版本是否有效
    /// </summary>
    /// <param name="revitbb"></param>
    /// <returns></returns>
    [MethodImpl(MethodImplOptions.NoInlining)]
    public static bool VerifyRevitVersion(int revitbb, out string reErr)
    {
      // Checks run in order: the year must be among the CxTools subfolders, its install folder
      // must be in the registry, and revit.exe must exist there; reErr holds the first failure.
      reErr = null;
      List<int> versions = GetSoftwareSupportRevitVersions();
      if (versions.Contains(revitbb) == false)
      {
        // The message assumes versions is non-empty; it quotes the lowest and highest entries as
        // the supported range.
        reErr = string.Format("无忧工具箱暂时不支持revit{0},\n兼容revit,{1}—{2}版本", revitbb,
          versions.Min(), versions.Max());
        return false;
      }
      // revit安装路径
      string rvtPath = GetRvtStartupPath(revitbb);
      if (string.IsNullOrWhiteSpace(rvtPath))
      {
        reErr = string.Format("暂时没找到revit{0}的安装位置", revitbb);
        return false;
      }

      rvtPath += "\\revit.exe";
      if (File.Exists(rvtPath) == false)
      {
        reErr = string.Format("协助失败，,没有发现revit {0} 安装目录,文件{1}不存在", revitbb, rvtPath);
        return false;
      }
      return true;
    }


    /// <summary>
    /// 根据rvt版本获取对应的rvt安装路径
    /// </summary>
    /// <param name="revitbb"></param>
    [MethodImpl(MethodImplOptions.NoInlining)]
    public static string GetRvtStartupPath(int revitbb)
    {
      // Reads InstallationLocation from the first subkey of HKLM\SOFTWARE\Autodesk\RevitAPI\<year>
      // whose name contains Au (case-sensitive) and whose value is non-empty; returns an empty
      // string when the key or such a value is missing. A 32-bit process sees the WOW6432Node view
      // of this key.
      string path = @"SOFTWARE\Autodesk\RevitAPI\" + revitbb.ToString();
      RegistryKey registryKey = Registry.LocalMachine.OpenSubKey(path, false);
      if (registryKey == null) return "";
      string[] names = registryKey.GetSubKeyNames();
      string installLocation = "";
      foreach (var keyname in names)
      {
        if (keyname.Contains("Au"))
        {
          RegistryKey subKey = registryKey.OpenSubKey(keyname, false);
          object regvalue = subKey.GetValue("InstallationLocation");
          subKey.Close();
          if (regvalue == null || string.IsNullOrEmpty(regvalue.ToString()))
          {
            continue;
          }

          installLocation = regvalue.ToString();

          break;
        }
      }
      registryKey.Close();
      return installLocation;
    }

    /// <summary>
    /// Turns subfolder names of CxTools into years: Revit2021 and 2021 both give 2021, and names
    /// that do not parse after removing Revit are skipped. The list keeps GetDirectories order and
    /// is not sorted.
    /// </summary>
    [MethodImpl(MethodImplOptions.NoInlining)]
    public static List<int> GetSoftwareSupportRevitVersions()
    {
      string[] paths = System.IO.Directory.GetDirectories(EduModule.SystemPath + @"\CxTools");
      List<int> softRVs = new List<int>();
      foreach (var item in paths)
      {
        // GetFileNameWithoutExtension drops any dotted suffix, so a folder named Revit2020.old
        // still counts as 2020.
        var name = Path.GetFileNameWithoutExtension(item);
        name = name.Replace("Revit", "");
        int version;
        if (int.TryParse(name, out version))
        {
          softRVs.Add(version);
        }
      }


      return softRVs;
    }

    /// <summary>
    /// Checks, in order, for invalid path characters, a rooted path, and invalid file-name
    /// characters in each backslash-separated part, and sets error to the first problem found; an
    /// ArgumentException from the Path methods maps to a general message.
    /// </summary>
    [MethodImpl(MethodImplOptions.NoInlining)]
    public static bool IsValidPath(string path, out string error)
    {
      error = null;
      try
      {
        // 检查非法字符  
        if (path.IndexOfAny(Path.GetInvalidPathChars()) >= 0)
        {
          error = @"路径含有非法字符";
          return false;
        }

        // 检查相对路径  
        if (!Path.IsPathRooted(path))
        {
          error = @"路径不是绝对路径";
          return false;
        }

        // 检查驱动器字符  
        string root = Path.GetPathRoot(path);
        // Trimming the root's characters leaves only the folder parts, e.g. C:\Data\a.rfa becomes
        // Data\a.rfa, so the drive's colon is not tested as a name character.
        path = path.TrimStart(root.ToCharArray());

        // 检查目录名的合法性  
        string[] dirs = path.Split('\\');
        foreach (string part in dirs)
        {
          if (part.IndexOfAny(Path.GetInvalidFileNameChars()) >= 0)
          {
            error = @"目录名非法";
            return false;
          }
        }

        return true;
      }
      catch (ArgumentException)
      {
        error = @"路径不合法";
        return false;
      }
    }

    /// <summary>
    /// Returns path unchanged when no such file exists; otherwise returns a name in the same folder
    /// whose trailing number is one more than the largest trailing number of any file there with
    /// the same extension.
    /// </summary>
    [MethodImpl(MethodImplOptions.NoInlining)]
    public static string GetDefaultPath(string path)
    {
      string error;
      IsValidPath(path, out error);
      if (!File.Exists(path)) return path;
      string folder = Path.GetDirectoryName(Path.GetFullPath(path));
      string[] names = Directory.GetFiles(folder, "*" + Path.GetExtension(path));

      List<string> otherNames = new List<string>();
      foreach (var item in names)
      {
        otherNames.Add(Path.GetFileNameWithoutExtension(item));
      }
      // Example: the folder holds wall.rfa, wall3.rfa and door7.rfa, so the maximum is 7 and
      // wall3.rfa becomes wall8.rfa; with no numbered names the suffix is 1.
      int maxEndNumble = GetEndMaxNumble(otherNames) + 1;
      string fileName = Path.GetFileNameWithoutExtension(path);
      string pattern = @"\d+$";
      string result = Regex.Match(fileName, pattern).Value;
      if (string.IsNullOrWhiteSpace(result))
      {
        fileName += maxEndNumble;
      }
      else
      {
        // TrimEnd with the matched digits removes exactly the trailing digit run, since the
        // character before that run is not a digit.
        fileName = fileName.TrimEnd(result.ToCharArray());
        fileName += maxEndNumble;
      }
      // Like the early return above, this returns a path: the numbered name in the same folder,
      // with the same extension.
      return Path.Combine(folder, fileName + Path.GetExtension(path));
    }

    /// <summary>
    /// Returns the largest number ending any name, or 0 when no name ends in digits.
    /// </summary>
    [MethodImpl(MethodImplOptions.NoInlining)]
    public static int GetEndMaxNumble(List<string> names)
    {
      int maxNumble = 0;
      foreach (var item in names)
      {
        string pattern = @"\d+$";
        string result = Regex.Match(item, pattern).Value;
        if (!string.IsNullOrWhiteSpace(result))
        {
          // A run too large for an int, such as a timestamp, is skipped.
          int number;
          if (int.TryParse(result, out number) && maxNumble < number) maxNumble = number;
        }
      }
      return maxNumble;
    }
  }
}
