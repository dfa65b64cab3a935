/*
 * Event handler signature taking a sender and a System.Data.Common RowUpdatedEventArgs.
 */
using System.Data.Common;

namespace Licensing
{
    internal delegate void RowUpdatedHandler(object sender, RowUpdatedEventArgs e);
}
