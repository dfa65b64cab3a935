/*
 * Event handler signature taking a sender and a System.Data.Common RowUpdatingEventArgs.
 */
using System.Data.Common;

namespace Licensing
{
    internal delegate void RowUpdatingHandler(object sender, RowUpdatingEventArgs e);
}
