using System.Windows;

namespace Clock.Components.Windows
{
    /// <summary>
    /// Window for a FunctionalDialogViewModel: the functional group's view made by its view factory,
    /// with Read and Load buttons for the group's registers.
    /// </summary>
    public partial class FunctionalDialog : Window
    {
        public FunctionalDialog()
        {
            InitializeComponent();
        }
    }
}
