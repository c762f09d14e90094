using System.Globalization;
using System.Resources;

namespace ObvaTo.Properties
{
    /// <summary>
    /// The project's resources class (the shape a C# project's resources file gives). The
    /// plug-in keeps no resource entries today; its images are drawn in code.
    /// </summary>
    internal class Resources
    {
        private static ResourceManager resourceMan;

        internal static ResourceManager ResourceManager
        {
            get
            {
                if (resourceMan == null)
                    resourceMan = new ResourceManager("ObvaTo.Properties.Resources", typeof(Resources).Assembly);

                return resourceMan;
            }
        }

        internal static CultureInfo Culture { get; set; }
    }
}
