// Stand-in for PsCustomControls.PsDatePicker (outside code that can't be had here):
// WPF's DatePicker, whose SelectedDate (DateTime?) binds two-way by default.
using System.Windows.Controls;

namespace PsCustomControls;

public class PsDatePicker : DatePicker
{
}
