/*
 * Code-behind for a XAML view; its constructor only loads the markup.
 */
namespace Azure_Management_Suite
{
    public partial class NoDataFound
    {
        public NoDataFound()
        {
            InitializeComponent();
        }
    }
}
