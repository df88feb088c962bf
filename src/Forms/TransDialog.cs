using System;
using System.Windows.Forms;

namespace CrmSynchAddIn.Forms
{
    /// <summary>
    /// Base of the add-in's pop-ups. With fadeIn the window starts transparent and fades in
    /// after it is loaded, so a notification does not appear abruptly.
    /// </summary>
    public class TransDialog : Form
    {
        private readonly bool _fadeIn;
        private Timer _fadeTimer;

        public TransDialog(bool fadeIn)
        {
            _fadeIn = fadeIn;
            if (_fadeIn)
                Opacity = 0;
        }

        protected override void OnLoad(EventArgs e)
        {
            base.OnLoad(e);
            if (!_fadeIn)
                return;

            _fadeTimer = new Timer {Interval = 50};
            _fadeTimer.Tick += FadeTimerTick;
            _fadeTimer.Start();
        }

        void FadeTimerTick(object sender, EventArgs e)
        {
            Opacity = Math.Min(1.0, Opacity + 0.1);
            if (Opacity >= 1.0)
                _fadeTimer.Stop();
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing && _fadeTimer != null)
                _fadeTimer.Dispose();
            base.Dispose(disposing);
        }
    }
}
