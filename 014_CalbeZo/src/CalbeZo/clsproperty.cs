/*
 * Internal class holding a private CultureInfo field, which its empty constructor leaves null.
 */
using System.Globalization;

namespace CalbeZo
{
     internal class clsproperty
     {
         private CultureInfo cinfo;

         public clsproperty()
         {
         }
     }
}
