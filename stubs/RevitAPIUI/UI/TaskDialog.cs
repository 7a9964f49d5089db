// Stand-in for the Revit UI API (RevitAPIUI.dll): TaskDialog. No window opens here: Show raises the
// DialogBoxShowing event (with TaskDialogShowingEventArgs), and the result is the one a handler
// chose with OverrideResult, else the dialog's default button.
using System;
using System.Collections.Generic;
using System.Linq;
using Autodesk.Revit.Proxy.UI.Events;

namespace Autodesk.Revit.UI
{
    public enum TaskDialogResult { None = 0, Ok = 1, Cancel = 2, Retry = 4, Yes = 6, No = 7, Close = 8, CommandLink1 = 1001, CommandLink2 = 1002, CommandLink3 = 1003, CommandLink4 = 1004 }

    [Flags]
    public enum TaskDialogCommonButtons { None = 0, Ok = 1, Yes = 2, No = 4, Cancel = 8, Retry = 16, Close = 32 }

    public enum TaskDialogCommandLinkId { CommandLink1 = 1001, CommandLink2 = 1002, CommandLink3 = 1003, CommandLink4 = 1004 }

    public enum TaskDialogIcon { TaskDialogIconNone, TaskDialogIconWarning, TaskDialogIconError, TaskDialogIconInformation, TaskDialogIconShield }

    public class TaskDialog : Autodesk.Revit.DB.APIObject
    {
        private readonly List<(TaskDialogCommandLinkId id, string text, string description)> links = new List<(TaskDialogCommandLinkId, string, string)>();

        public TaskDialog(string title) { Title = title ?? ""; }

        public string Title { get; set; }
        public string MainInstruction { get; set; } = "";
        public string MainContent { get; set; } = "";
        public TaskDialogCommonButtons CommonButtons { get; set; } = TaskDialogCommonButtons.None;
        public TaskDialogResult DefaultButton { get; set; } = TaskDialogResult.None;
        public TaskDialogIcon MainIcon { get; set; } = TaskDialogIcon.TaskDialogIconNone;

        public void AddCommandLink(TaskDialogCommandLinkId id, string mainContent) => AddCommandLink(id, mainContent, "");
        public void AddCommandLink(TaskDialogCommandLinkId id, string mainContent, string supportingContent) => links.Add((id, mainContent, supportingContent));

        public TaskDialogResult Show()
        {
            var proxy = new TaskDialogShowingEventArgsProxy { DialogId = "TaskDialog_" + Title, Message = MainInstruction + (MainContent.Length > 0 ? Environment.NewLine + MainContent : "") };
            var chosen = UIHost.RaiseDialogBoxShowing(this, proxy);
            return chosen != 0 ? (TaskDialogResult)chosen : DefaultResult();
        }

        /// <summary>
        /// Revit waits for the user's click, but this stub picks the result itself: DefaultButton
        /// when set, else the first command link added, else the first of Ok, Yes, No, Cancel,
        /// Retry, Close found in CommonButtons, else Close. For example, Yes|No with no
        /// DefaultButton gives Yes, and the static Show(title, text) sets Close, so it gives Close.
        /// </summary>
        private TaskDialogResult DefaultResult()
        {
            if (DefaultButton != TaskDialogResult.None) return DefaultButton;
            if (links.Count > 0) return (TaskDialogResult)links[0].id;
            foreach (var (flag, result) in new[] { (TaskDialogCommonButtons.Ok, TaskDialogResult.Ok), (TaskDialogCommonButtons.Yes, TaskDialogResult.Yes), (TaskDialogCommonButtons.No, TaskDialogResult.No), (TaskDialogCommonButtons.Cancel, TaskDialogResult.Cancel), (TaskDialogCommonButtons.Retry, TaskDialogResult.Retry), (TaskDialogCommonButtons.Close, TaskDialogResult.Close) })
                if (CommonButtons.HasFlag(flag)) return result;
            return TaskDialogResult.Close;
        }

        public static TaskDialogResult Show(string title, string mainInstruction) =>
            new TaskDialog(title) { MainInstruction = mainInstruction, CommonButtons = TaskDialogCommonButtons.Close }.Show();
        public static TaskDialogResult Show(string title, string mainInstruction, TaskDialogCommonButtons buttons) =>
            new TaskDialog(title) { MainInstruction = mainInstruction, CommonButtons = buttons }.Show();
        public static TaskDialogResult Show(string title, string mainInstruction, TaskDialogCommonButtons buttons, TaskDialogResult defaultButton) =>
            new TaskDialog(title) { MainInstruction = mainInstruction, CommonButtons = buttons, DefaultButton = defaultButton }.Show();
    }
}
