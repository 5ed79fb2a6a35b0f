/*
 * Makes one folder the source of missing assemblies and native libraries for the current process:
 * the constructor prepends it to PATH and subscribes an AssemblyResolve handler that loads
 * <name>.dll from it.
 */
using System;

namespace EduAPI.Net
{
  using System.IO;
  using System.Reflection;
  using System.Resources;

  public class DllInit
  {
    /// <summary>
    /// 参数路径下的dll文件信息
    /// </summary>
    public string DllPath;
    /// <summary>
    /// 初始化dll的自动加载
    /// </summary> 
    public DllInit(string path)
    {
      if (path != null)
      {
        DllPath = path;
      }
      AddEnvironmentPaths(DllPath);
      AppDomain.CurrentDomain.AssemblyResolve += new ResolveEventHandler(CurrentDomain_AssemblyResolve);
    }

    /// <summary>
    /// 将路径加入环境变量Path
    /// </summary>
    /// <param name="path"></param>
    private void AddEnvironmentPaths(string path)
    {
      string currentPath = Environment.GetEnvironmentVariable("Path");
      if (currentPath == null)
      {
        currentPath = "";
      }
      // Only this process's PATH changes; putting the folder first means it is searched before
      // existing entries.
      Environment.SetEnvironmentVariable("Path", path + ";" + currentPath);
    }

    /// <summary>
    /// Runs only when normal probing fails; returning null lets the load fail as usual.
    /// </summary>
    private Assembly CurrentDomain_AssemblyResolve(Object sender, ResolveEventArgs args)
    {
      AssemblyName assemblyName = new AssemblyName(args.Name);
      string path = Path.Combine(DllPath, assemblyName.Name) + ".dll";
      Assembly result;
      if (File.Exists(path))
      {
        Console.WriteLine("加载成功：" + path);
        result = Assembly.LoadFrom(path);
      }
      else
      {
        result = null;
      }
      return result;
    }
  }
}
