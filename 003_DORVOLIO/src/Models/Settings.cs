/*
 * Configuration values: printer IP, data-source ID and credentials, sync time, UUID, a
 * local-database flag with IP and PORT, auto-login, and ImageSaveToDB, named like the 查询商品 flag
 * that decides whether product images are read.
 */
using SQLite;

namespace DORVOLIO.Models
{
    public class Settings
    {
         
        public string PrinterIP { get; set; }

       
        public string DSID { get; set; }
        public string DSUser { get; set; }
        public string DSPassword { get; set; }
        public string SyncTime { get; set; }
        public string UUID { get; set; }
        public bool isLocalDB{ get; set; }
        public string IP{ get; set; }
        public string PORT{ get; set; }
        public bool Autologin{ get; set; }
        public bool ImageSaveToDB{ get; set; }
        

    }
}
