using System;
using System.CodeDom.Compiler;
using System.ComponentModel;
using System.Diagnostics;
using System.Web.Services;
using System.Xml.Serialization;
using ZALLETIA.LocatorHub.Client.Configuration;

namespace ZALLETIA.LocatorHub.Client.Hub
{
	/// <remarks/>
	[GeneratedCodeAttribute("System.Web.Services", "2.0.50727.3053")]
	[DesignerCategoryAttribute("code")]
	[DebuggerStepThroughAttribute()]
	internal class GeocodeCompletedEventArgs : AsyncCompletedEventArgs
	{
		private object[] results;

        /// <remarks/>
		internal GeocodeCompletedEventArgs(object[] results, Exception exception, bool cancelled, object userState)
            : 
                base(exception, cancelled, userState)
		{
			this.results = results;
		}

		/// <remarks/>
		public GeocodeResult Result
		{
			get
			{
				RaiseExceptionIfNecessary();
				return ((GeocodeResult)(this.results[0]));
			}
		}
	}
}
