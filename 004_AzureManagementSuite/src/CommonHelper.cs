/*
 * Declares an empty helper class whose constructor does no work.
 */
using System.Windows;

namespace Azure_Management_Suite
{
    class CommonHelper
    {
        public CommonHelper()
        {
        }
    }
}
