// Stand-in for the maker's GetDirectorySize library: the size of a folder and its subfolders.
namespace GetDirectorySize
{
    public class GetDirectorySize
    {
    }
}
