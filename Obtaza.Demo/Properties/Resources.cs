using System.Drawing;

namespace Obtaza.Properties
{
    /// <summary>
    /// The line-state pictures that StatusCtrl shows, embedded from the Tel_*.png files beside
    /// this file (blank placeholders). Each read gives a new Bitmap.
    /// </summary>
    internal class Resources
    {
        private static Bitmap Load(string Name)
        {
            return new Bitmap(typeof(Resources).Assembly.GetManifestResourceStream("Obtaza.Properties." + Name + ".png"));
        }

        internal static Bitmap Tel_Disconnect { get { return Load("Tel_Disconnect"); } }
        internal static Bitmap Tel_LineInUse { get { return Load("Tel_LineInUse"); } }
        internal static Bitmap Tel_OffHook { get { return Load("Tel_OffHook"); } }
        internal static Bitmap Tel_OnHook { get { return Load("Tel_OnHook"); } }
        internal static Bitmap Tel_Ringing { get { return Load("Tel_Ringing"); } }
    }
}
