/*
 * Shows OK-only message boxes with a fixed caption, with or without an owner window.
 */
using System.Windows.Forms;

namespace EduAPI.Net
{
    public class MessageBoxEx
  {
    public static void Show(string msg)
    {
      MessageBox.Show(msg, "提示", MessageBoxButtons.OK);
    }

    public static void Show(IWin32Window owner, string msg)
    {
      MessageBox.Show(owner, msg, "提示", MessageBoxButtons.OK);
    }
  }
}
