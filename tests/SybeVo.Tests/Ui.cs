using System;
using System.Collections;
using System.Collections.Generic;
using System.Reflection;
using System.Windows.Forms;

/// <summary>
/// Runs a dialog as its callers do (ShowDialog); a timer runs the steps in turn, answers each
/// message box with the next answer (recording its text) and hands other dialogs to OnDialog.
/// </summary>
class Ui
{
    public readonly List<string> Texts = new List<string>();
    public readonly Queue<DialogResult> Answers = new Queue<DialogResult>();
    public Action<Form> OnDialog;
    private readonly List<Form> seen = new List<Form>();

    public DialogResult Run(Form dialog, params Action[] steps)
    {
        Exception failure = null;
        int next = 0, idle = 0;
        bool busy = false, shown = false;
        // The steps begin once the dialog has loaded (its start may show a message first).
        dialog.Shown += (s, e) => shown = true;
        // Two timers: a timer does not tick again while its own Tick runs a nested dialog.
        Timer timer = new Timer { Interval = 50 }, answerer = new Timer { Interval = 50 };
        answerer.Tick += (s, e) => Answer(dialog);
        answerer.Start();
        timer.Tick += (s, e) =>
        {
            if (busy || !shown) return;
            busy = true;
            try
            {
                if (next < steps.Length) steps[next++]();
                else if (++idle > 10) dialog.DialogResult = DialogResult.Cancel;
            }
            catch (Exception ex)
            {
                failure = ex;
                next = steps.Length;
                dialog.DialogResult = DialogResult.Cancel;
            }
            busy = false;
        };
        timer.Start();
        DialogResult result = dialog.ShowDialog();
        dialog.Dispose();
        timer.Dispose();
        answerer.Dispose();
        if (failure != null) throw new Exception("step failed", failure);
        return result;
    }

    private void Answer(Form dialog)
    {
        foreach (Form open in new ArrayList(Application.OpenForms))
        {
            if (open == dialog || !open.Modal || seen.Contains(open)) continue;
            seen.Add(open);
            if (open.GetType().Name == "MessageBoxForm")
            {
                Texts.Add((string)Get(open, "msgbox_text"));
                open.DialogResult = Answers.Count > 0 ? Answers.Dequeue() : DialogResult.Cancel;
            }
            else if (OnDialog != null) OnDialog(open);
            else
            {
                Texts.Add(open.GetType().Name);
                open.DialogResult = DialogResult.Cancel;
            }
            return;
        }
    }

    /// <summary>Pumps messages until the condition holds or the time is up.</summary>
    public static bool Wait(Func<bool> condition, int milliseconds)
    {
        DateTime end = DateTime.Now.AddMilliseconds(milliseconds);
        while (!condition() && DateTime.Now < end)
        {
            Application.DoEvents();
            System.Threading.Thread.Sleep(20);
        }
        return condition();
    }

    private static MemberInfo Member(Type type, string name)
    {
        for (; type != null; type = type.BaseType)
        {
            MemberInfo[] found = type.GetMember(name, BindingFlags.Public | BindingFlags.NonPublic | BindingFlags.Instance);
            if (found.Length > 0) return found[0];
        }
        throw new MissingMemberException(name);
    }

    public static object Get(object o, string name)
    {
        MemberInfo m = Member(o.GetType(), name);
        return m is FieldInfo ? ((FieldInfo)m).GetValue(o) : ((PropertyInfo)m).GetValue(o, null);
    }

    public static object Call(object o, string name, params object[] args)
    {
        return ((MethodInfo)Member(o.GetType(), name)).Invoke(o, args);
    }

    /// <summary>Runs a menu handler of the dialog.</summary>
    public static void Click(object o, string handler)
    {
        Call(o, handler, o, EventArgs.Empty);
    }
}
