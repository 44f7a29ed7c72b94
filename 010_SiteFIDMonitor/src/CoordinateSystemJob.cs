using System.IO;
using Norlanor.Workflow.Jobs;

namespace SiteFID_Monitor
{
    /// <summary>
    /// The coordinate system of the global site configuration. "List" fills its systems from the
    /// coordinate database; "Write" writes the picked zone's .dat file and makes it the one .dat of
    /// the site's Maps folder, where FastMapService reads it.
    /// </summary>
    public class CoordinateSystemJob : HeadlessJob
    {
        public string Action { get; set; }
        public Site Site { get; set; }

        public CoordinateSystem CoordinateSystem
        {
            get { return UserSettingsService.Settings.SiteGlobalConfig.CoordinateSystem; }
        }

        public override void Start()
        {
            if (Action == "List")
            {
                CoordinateSystem.PopulateList();
            }
            else if (CoordinateSystem.CreateCoordinateDatFile().Length > 0)
            {
                string maps = Site.MapDirectory;
                foreach (string old in Directory.GetFiles(maps, "*.dat"))
                {
                    File.Delete(old);
                }
                string datFile = CoordinateSystem.CoordinateDatFile.FileName;
                File.Copy(datFile, maps + Path.GetFileName(datFile));
                UserSettingsService.Save();
            }
            SetState("Done");
        }
    }
}
