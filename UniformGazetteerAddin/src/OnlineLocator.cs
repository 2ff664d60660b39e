using System.Collections.Generic;

namespace UniformGazetteerAddin
{
    /// <summary>
    /// One gazetteer locator of the user's configuration: the GazOps service it calls and the
    /// targets it offers.
    /// </summary>
    public class OnlineLocator
    {
        public OnlineLocator()
        {
            // Load adds to the list straight away, so it is never null.
            Targets = new List<string>();
        }

        public string Name { get; set; }

        public string Description { get; set; }

        /// <summary>
        /// Gazetteer id on the service; saved as the LocatorId attribute.
        /// </summary>
        public string GazId { get; set; }

        public string Url { get; set; }

        public string Username { get; set; }

        public string Password { get; set; }

        /// <summary>
        /// The target of the current search, set by RunSearch.
        /// </summary>
        public string Target { get; set; }

        /// <summary>
        /// Lower-case target names: address, placename, postcode, street.
        /// </summary>
        public List<string> Targets { get; set; }
    }
}
