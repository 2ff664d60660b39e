namespace ZALLETIA.LocatorHub.Framework.Connectivity.Properties
{
    /// <summary>
    /// Strongly-typed access to the images in Resources.resx.
    /// </summary>
    internal class Resources
    {
        private static global::System.Resources.ResourceManager resourceMan;

        internal static global::System.Resources.ResourceManager ResourceManager
        {
            get
            {
                if (object.ReferenceEquals(resourceMan, null))
                {
                    resourceMan = new global::System.Resources.ResourceManager("ZALLETIA.LocatorHub.Framework.Connectivity.Properties.Resources", typeof(Resources).Assembly);
                }
                return resourceMan;
            }
        }

        internal static System.Drawing.Bitmap Database_48_h_p
        {
            get { return ((System.Drawing.Bitmap)(ResourceManager.GetObject("Database 48 h p"))); }
        }
    }
}
