using System;
using System.CodeDom.Compiler;
using System.ComponentModel;
using System.Diagnostics;

namespace ZALLETIA.LocatorHub.Client.Hub
{
	/// <remarks/>
	[GeneratedCodeAttribute("System.Web.Services", "2.0.50727.3053")]
	[DesignerCategoryAttribute("code")]
	[DebuggerStepThroughAttribute()]
	internal class FetchRecordCompletedEventArgs : AsyncCompletedEventArgs
	{
		private object[] results;

		/// <remarks/>
		internal FetchRecordCompletedEventArgs(object[] results, Exception exception, bool cancelled, object userState)
			: base(exception, cancelled, userState)
		{
			this.results = results;
		}

		/// <remarks/>
		public FetchRecordResult Result
		{
			get
			{
				RaiseExceptionIfNecessary();
				return ((FetchRecordResult)(this.results[0]));
			}
		}
	}

	/// <remarks/>
	[GeneratedCodeAttribute("System.Web.Services", "2.0.50727.3053")]
	[DesignerCategoryAttribute("code")]
	[DebuggerStepThroughAttribute()]
	internal class FetchRecord_BinaryCompletedEventArgs : AsyncCompletedEventArgs
	{
		private object[] results;

		/// <remarks/>
		internal FetchRecord_BinaryCompletedEventArgs(object[] results, Exception exception, bool cancelled, object userState)
			: base(exception, cancelled, userState)
		{
			this.results = results;
		}

		/// <remarks/>
		public byte[] Result
		{
			get
			{
				RaiseExceptionIfNecessary();
				return ((byte[])(this.results[0]));
			}
		}
	}

	/// <remarks/>
	[GeneratedCodeAttribute("System.Web.Services", "2.0.50727.3053")]
	[DesignerCategoryAttribute("code")]
	[DebuggerStepThroughAttribute()]
	internal class Geocode_BinaryCompletedEventArgs : AsyncCompletedEventArgs
	{
		private object[] results;

		/// <remarks/>
		internal Geocode_BinaryCompletedEventArgs(object[] results, Exception exception, bool cancelled, object userState)
			: base(exception, cancelled, userState)
		{
			this.results = results;
		}

		/// <remarks/>
		public byte[] Result
		{
			get
			{
				RaiseExceptionIfNecessary();
				return ((byte[])(this.results[0]));
			}
		}
	}

	/// <remarks/>
	[GeneratedCodeAttribute("System.Web.Services", "2.0.50727.3053")]
	[DesignerCategoryAttribute("code")]
	[DebuggerStepThroughAttribute()]
	internal class ListLocatorsCompletedEventArgs : AsyncCompletedEventArgs
	{
		private object[] results;

		/// <remarks/>
		internal ListLocatorsCompletedEventArgs(object[] results, Exception exception, bool cancelled, object userState)
			: base(exception, cancelled, userState)
		{
			this.results = results;
		}

		/// <remarks/>
		public RemoteLocator[] Result
		{
			get
			{
				RaiseExceptionIfNecessary();
				return ((RemoteLocator[])(this.results[0]));
			}
		}
	}

	/// <remarks/>
	[GeneratedCodeAttribute("System.Web.Services", "2.0.50727.3053")]
	[DesignerCategoryAttribute("code")]
	[DebuggerStepThroughAttribute()]
	internal class MatchCompletedEventArgs : AsyncCompletedEventArgs
	{
		private object[] results;

		/// <remarks/>
		internal MatchCompletedEventArgs(object[] results, Exception exception, bool cancelled, object userState)
			: base(exception, cancelled, userState)
		{
			this.results = results;
		}

		/// <remarks/>
		public MatchResult Result
		{
			get
			{
				RaiseExceptionIfNecessary();
				return ((MatchResult)(this.results[0]));
			}
		}
	}

	/// <remarks/>
	[GeneratedCodeAttribute("System.Web.Services", "2.0.50727.3053")]
	[DesignerCategoryAttribute("code")]
	[DebuggerStepThroughAttribute()]
	internal class Match_BinaryCompletedEventArgs : AsyncCompletedEventArgs
	{
		private object[] results;

		/// <remarks/>
		internal Match_BinaryCompletedEventArgs(object[] results, Exception exception, bool cancelled, object userState)
			: base(exception, cancelled, userState)
		{
			this.results = results;
		}

		/// <remarks/>
		public byte[] Result
		{
			get
			{
				RaiseExceptionIfNecessary();
				return ((byte[])(this.results[0]));
			}
		}
	}

	/// <remarks/>
	[GeneratedCodeAttribute("System.Web.Services", "2.0.50727.3053")]
	[DesignerCategoryAttribute("code")]
	[DebuggerStepThroughAttribute()]
	internal class RectifyCompletedEventArgs : AsyncCompletedEventArgs
	{
		private object[] results;

		/// <remarks/>
		internal RectifyCompletedEventArgs(object[] results, Exception exception, bool cancelled, object userState)
			: base(exception, cancelled, userState)
		{
			this.results = results;
		}

		/// <remarks/>
		public RectifyResult Result
		{
			get
			{
				RaiseExceptionIfNecessary();
				return ((RectifyResult)(this.results[0]));
			}
		}
	}

	/// <remarks/>
	[GeneratedCodeAttribute("System.Web.Services", "2.0.50727.3053")]
	[DesignerCategoryAttribute("code")]
	[DebuggerStepThroughAttribute()]
	internal class Rectify_BinaryCompletedEventArgs : AsyncCompletedEventArgs
	{
		private object[] results;

		/// <remarks/>
		internal Rectify_BinaryCompletedEventArgs(object[] results, Exception exception, bool cancelled, object userState)
			: base(exception, cancelled, userState)
		{
			this.results = results;
		}

		/// <remarks/>
		public byte[] Result
		{
			get
			{
				RaiseExceptionIfNecessary();
				return ((byte[])(this.results[0]));
			}
		}
	}

	/// <remarks/>
	[GeneratedCodeAttribute("System.Web.Services", "2.0.50727.3053")]
	[DesignerCategoryAttribute("code")]
	[DebuggerStepThroughAttribute()]
	internal class ReverseGeocodeCompletedEventArgs : AsyncCompletedEventArgs
	{
		private object[] results;

		/// <remarks/>
		internal ReverseGeocodeCompletedEventArgs(object[] results, Exception exception, bool cancelled, object userState)
			: base(exception, cancelled, userState)
		{
			this.results = results;
		}

		/// <remarks/>
		public ReverseGeocodeResult Result
		{
			get
			{
				RaiseExceptionIfNecessary();
				return ((ReverseGeocodeResult)(this.results[0]));
			}
		}
	}

	/// <remarks/>
	[GeneratedCodeAttribute("System.Web.Services", "2.0.50727.3053")]
	[DesignerCategoryAttribute("code")]
	[DebuggerStepThroughAttribute()]
	internal class ReverseGeocode_BinaryCompletedEventArgs : AsyncCompletedEventArgs
	{
		private object[] results;

		/// <remarks/>
		internal ReverseGeocode_BinaryCompletedEventArgs(object[] results, Exception exception, bool cancelled, object userState)
			: base(exception, cancelled, userState)
		{
			this.results = results;
		}

		/// <remarks/>
		public byte[] Result
		{
			get
			{
				RaiseExceptionIfNecessary();
				return ((byte[])(this.results[0]));
			}
		}
	}

	/// <remarks/>
	[GeneratedCodeAttribute("System.Web.Services", "2.0.50727.3053")]
	[DesignerCategoryAttribute("code")]
	[DebuggerStepThroughAttribute()]
	internal class CapabilitiesCompletedEventArgs : AsyncCompletedEventArgs
	{
		private object[] results;

		/// <remarks/>
		internal CapabilitiesCompletedEventArgs(object[] results, Exception exception, bool cancelled, object userState)
			: base(exception, cancelled, userState)
		{
			this.results = results;
		}

		/// <remarks/>
		public LocatorCapabilities Result
		{
			get
			{
				RaiseExceptionIfNecessary();
				return ((LocatorCapabilities)(this.results[0]));
			}
		}
	}
}
