/*
 * Read-only COM description of a kind of resource: its display name, internal name and
 * ResourceTypes category, reached from Resource.Definition.
 */
using System;
using System.Runtime.InteropServices;
 
namespace TruePlanningApi_16_2
{
	[ComImport, Guid("0E4C6721-EFE7-4A7C-8D85-E56CD3BF40D7")]
	public interface ResourceDefinition
	{

		// Properties

		[DispId(1)]
		string Name { [DispId(1)] [return: MarshalAs(UnmanagedType.BStr)] get; }

		[DispId(2)]
		string InternalName { [DispId(2)] [return: MarshalAs(UnmanagedType.BStr)] get; }

		[DispId(5)]
		ResourceTypes ResourceType { [DispId(5)] get; }

	}

}
