namespace System.Runtime.CompilerServices
{
	/// <summary>
	/// <para>Marker attribute that allows extension methods to be declared</para>
	/// </summary>
	public class ExtensionAttribute : Attribute
	{
		/// <summary>
		/// Defines the marker the C# compiler requires to emit extension methods.
		/// </summary>
		public ExtensionAttribute()
		{
		}
	}
}
