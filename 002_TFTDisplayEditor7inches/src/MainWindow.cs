using System.Windows;
using System.Windows.Controls;
using System.Windows.Media.Animation;

namespace TFTDisplayEditor_7_inches
{
    public partial class MainWindow : Window
    {        
    }


}
