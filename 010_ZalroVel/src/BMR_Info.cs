namespace ZalroVel
{
    /// <summary>A volume image (BMR) run: the imaging program, its status ini and the image settings.</summary>
    public class BMR_Info
    {
        public string BMR_Exepath = "";
        public string BMR_INIPath = "";
        public string BMR_INIStatus = "";
        public string BMR_INIProgress = "";
        public string BMR_INIFType = "";
        public string BMR_Bkup_Filepath = "";
        public string BMR_SourceVolume = "";
        public string Image_Bkup_Mode = "";
        public string Image_Bkup_Type = "";
        public string Image_Partitioning = "";
    }
}
