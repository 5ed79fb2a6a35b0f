// Stand-in for the licence and sign-in library (LockClass) that the commands of 002_EduRevitAPI call.
// It always refuses: it is never online, sign-in does nothing, no discipline is licensed, the user
// dialog returns at once with none, and the message table decodes nothing. See README.md, Stand-ins.
using System;
using System.Collections.Generic;

namespace LockClass
{
    public enum SpecialtyProductEnum
    {
        RevitPlugins
    }

    public static class SWSLLockClass
    {
        public static void InitValidate()
        {
        }

        public static bool IsOnLine() => false;

        /// <summary>Item1 tells whether the product is licensed: never.</summary>
        public static Tuple<bool, string> IsCheckMajor(SpecialtyProductEnum product) => Tuple.Create(false, "");
    }

    public static class AllLoginClass
    {
        public static bool IsLogin() => false;
    }

    public class UserInfo
    {
        /// <summary>The licensed disciplines by name: none.</summary>
        public Dictionary<string, string> PermissionMajorType { get; } = new Dictionary<string, string>();

        public void ShowDialog()
        {
        }
    }

    public static class CommonHelper
    {
        /// <summary>Numbered message table of the library, kept hidden: nothing is decoded.</summary>
        public static string GetLngValue(int id) => "";
    }
}
