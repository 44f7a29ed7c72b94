/*
 * A plug-in with no behaviour: configure, start and stop each return true and do nothing, Dispose
 * does nothing, and PlugInKey is a plain property.
 */
using System;

namespace SiteFID_Monitor
{
    public class GenericService : Norlanor.INorlanorPlugIn, IDisposable
    {
        public GenericService()
		{
		}

		public bool ConfigurePlugIn() 
		{
			return true;
		}
		
		public string PlugInKey { get; set; }
		
		public bool StartPlugIn() 
		{
			return true;
		}

		public bool StopPlugIn() 
		{
            return true;
		}

        public void Dispose()
        {
        }

    }
}
