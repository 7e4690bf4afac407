/*
 * Declares a click-handler signature whose ref argument lets each handler change or replace the
 * event data the raiser sees.
 */
using System.Windows.Forms;

namespace ObneVio.Controls
{
    internal delegate void DataGridTextButtonClickHandler(object sender, ref DataGridTextBoxClickEventArgs e);
}
