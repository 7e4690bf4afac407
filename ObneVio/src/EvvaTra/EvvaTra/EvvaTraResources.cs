/*
 * Lazily builds one shared ResourceManager for the EvvaTra resources on the first lookup, then
 * reuses it until Release clears it.
 */
using System.Resources;
using System.Reflection;

namespace ObneVio.EvvaTra.EvvaTra
{
	internal class EvvaTraResources
	{
		private static ResourceManager m_rm = null;

		private EvvaTraResources()
		{
		}

		public static string GetString(string name)
		{
			if(m_rm == null)
			{
				m_rm = new ResourceManager("ObneVio.EvvaTra.EvvaTra.EvvaTra", Assembly.GetAssembly(typeof(ObneVio.EvvaTra.EvvaTra.EvvaTra)));
			}
			return m_rm.GetString(name);
		}

		public static void Release()
		{
			if(m_rm!=null)
			{
				m_rm.ReleaseAllResources();
				// Clearing the cache lets a later GetString rebuild the manager.
				m_rm = null;
			}
		}
	}
}
