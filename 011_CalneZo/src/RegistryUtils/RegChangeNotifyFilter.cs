/*
 * Flag set of four change kinds whose distinct bits (1, 2, 4, 8) combine with OR.
 */
using System;
		
namespace RegistryUtils
{
	[Flags]
		public enum RegChangeNotifyFilter
	{
		Key = 1,
		Attribute = 2,
		Value = 4,
		Security = 8
	}
}
