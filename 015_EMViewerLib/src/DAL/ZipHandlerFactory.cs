using LaunchPadUtility;

namespace EMViewerLib.DAL
{
	/// <summary>
	/// Static class to create zip handlers
	/// </summary>
	public static class ZipHandlerFactory
	{
		public enum HandlerType
		{
			Undefined,
			Test,
			Prod
		}

		/// <summary>
		/// Only Prod yields a handler; Undefined and Test return null.
		/// </summary>
		public static IZipHandler GetZipHandler(HandlerType type)
		{
			IZipHandler zh = null;
			switch (type)
			{
				case HandlerType.Prod:
					zh = new DotNetZip();
					break;
			}
			return zh;
		}
	}
}
