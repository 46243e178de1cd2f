// The updater's My.MyWpfExtension.Application: the running Alrevo.Application, whose Info
// property gives the folder the updater was started from.
namespace Alrevo.My
{
    internal static class MyWpfExtension
    {
        internal static Alrevo.Application Application
        {
            get { return (Alrevo.Application)System.Windows.Application.Current; }
        }
    }
}
