/*
 * Public class with only a parameterless constructor that does no work.
 */
namespace GarleVik
{
     public class GarleVikClass
     {
         public GarleVikClass()
         {
         }
      }
}
