using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using System.Windows.Forms;

namespace CrmSynchAddIn.Tests
{
    /// <summary>
    /// Answers every modal window (message box or dialog) the add-in opens, on whatever thread it
    /// runs, as a user would: the answer runs on the window's own thread.
    /// </summary>
    internal sealed class ModalAnswer : IDisposable
    {
        private readonly System.Threading.Timer _timer;
        private readonly List<Form> _seen = new List<Form>();
        /// <summary>Captions of the windows answered, in order.</summary>
        public readonly List<string> Captions = new List<string>();

        public ModalAnswer(Action<Form> answer)
        {
            _timer = new System.Threading.Timer(_ =>
            {
                Form[] forms;
                try { forms = Application.OpenForms.Cast<Form>().ToArray(); }
                catch (InvalidOperationException) { return; }
                foreach (var form in forms)
                {
                    lock (_seen)
                    {
                        if (!form.Modal || !form.Visible || _seen.Contains(form))
                            continue;
                        _seen.Add(form);
                        Captions.Add(form.Text);
                    }
                    form.BeginInvoke(answer, form);
                }
            }, null, 50, 50);
        }

        /// <summary>Clicks the button captioned <paramref name="text"/> (access keys ignored).</summary>
        public ModalAnswer(string text) : this(form => Press(form, text)) { }

        public static void Press(Form form, string text)
        {
            form.Controls.OfType<Button>().Concat(form.Controls.Cast<Control>().SelectMany(c => c.Controls.OfType<Button>()))
                .First(b => b.Text.Replace("&", "") == text).PerformClick();
        }

        public void Dispose()
        {
            _timer.Dispose();
        }
    }
}
