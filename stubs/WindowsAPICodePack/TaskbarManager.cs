// Stand-in for Microsoft.WindowsAPICodePack.Taskbar: the progress shown on a window's button in
// the Windows taskbar. There is no such taskbar here, so IsPlatformSupported is false, callers show
// their progress another way, and the setters have nothing to show it on.
namespace Microsoft.WindowsAPICodePack.Taskbar
{
    public enum TaskbarProgressBarState
    {
        NoProgress = 0
    }

    public class TaskbarManager
    {
        private static readonly TaskbarManager _instance = new TaskbarManager();

        public static bool IsPlatformSupported { get { return false; } }

        public static TaskbarManager Instance { get { return _instance; } }

        public void SetProgressState(TaskbarProgressBarState state)
        {
        }

        public void SetProgressValue(int currentValue, int maximumValue)
        {
        }
    }
}
