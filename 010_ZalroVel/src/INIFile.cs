namespace ZalroVel
{
    /// <summary>The ini file class of 015 (VelreVel.TransferLibrary.INIFile), under the name 010's files use.</summary>
    public class INIFile : VelreVel.TransferLibrary.INIFile
    {
        public INIFile(string INIPath) : base(INIPath)
        {
        }
    }
}
