using System.Windows;
using Clock.Components.ViewModels;

namespace Clock.Components.Windows
{
    /// <summary>
    /// Dialog that shows a tool window view model with OK, Apply and Cancel buttons.
    /// </summary>
    public partial class ToolWindow : Window
    {
        public ToolWindow()
        {
            InitializeComponent();
        }

        /// <summary>
        /// OK validates the view model and closes the dialog unless the validation was cancelled.
        /// </summary>
        private void _OkButton_Click(object sender, RoutedEventArgs e)
        {
            var viewModel = DataContext as ToolWindowViewModel;
            if (viewModel == null || viewModel.ValidateProperties())
            {
                DialogResult = true;
            }
        }
    }
}
