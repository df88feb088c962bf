using System;
using System.Collections.Generic;
using CrmSynchAddIn.Properties;
using CrmSynchAddIn.Utilities;
using Microsoft.Office.Core;
using Microsoft.Office.Interop.Outlook;
using Exception = System.Exception;

namespace CrmSynchAddIn.Wrappers
{
    /// <summary>
    /// One per Outlook Explorer window. Outlook before 2010 has no explorer ribbon, so there the
    /// wrapper puts the CRM menu on the window's menu bar; its buttons reach Connect.ClickHandler,
    /// which dispatches on their tags. When the window closes, the wrapper lets go of it.
    /// </summary>
    internal class ExplorerWrapper
    {
        private const string Class = "ExplorerWrapper.";
        private Explorer _explorer;
        private CommandBarPopup _cbbMain;
        /// <summary>
        /// The buttons are kept referenced, or their Click events stop with the collected wrappers.
        /// </summary>
        private readonly List<CommandBarButton> _buttons = new List<CommandBarButton>();

        public ExplorerWrapper(Explorer explorer)
        {
            _explorer = explorer;
            ((ExplorerEvents_10_Event)_explorer).Close += ExplorerClose;

            if (Convert.ToInt32(Globals.Connect.OutlookApplication.Version.Split('.')[0]) < 14)
                AddMenu();
        }

        /// <summary>
        /// Builds the CRM popup with the Synch, Log, Configuration, Tech Support and About buttons.
        /// </summary>
        private void AddMenu()
        {
            try
            {
                CommandBar menuBar = _explorer.CommandBars.ActiveMenuBar;
                _cbbMain = (CommandBarPopup)menuBar.Controls.Add(MsoControlType.msoControlPopup, Type.Missing, Type.Missing, Type.Missing, true);
                _cbbMain.Caption = Resources.cbb_main;
                _cbbMain.TooltipText = Resources.cbb_main_tip;
                _cbbMain.Tag = "CRM.Main";
                _cbbMain.BeginGroup = true;
                _cbbMain.Visible = true;

                AddButton(Resources.cbb_synch, "CRM.Synch", false);
                AddButton(Resources.cbb_log, "CRM.Log", true);
                AddButton(Resources.cbb_config, "CRM.Config", false);
                AddButton(Resources.cbb_tech_support, "CRM.Support", true);
                AddButton(Resources.cbb_about, "CRM.About", false);
            }
            catch (Exception ex)
            {
                Logger.GetInstance().Error(Class + "AddMenu", ex.ToString());
            }
        }

        private void AddButton(string caption, string tag, bool beginGroup)
        {
            var button = (CommandBarButton)_cbbMain.Controls.Add(MsoControlType.msoControlButton, Type.Missing, Type.Missing, Type.Missing, true);
            button.Caption = caption;
            button.Tag = tag;
            button.Style = MsoButtonStyle.msoButtonCaption;
            button.BeginGroup = beginGroup;
            button.Visible = true;
            button.Click += Globals.Connect.ClickHandler;
            _buttons.Add(button);
        }

        /// <summary>
        /// Unhooks the buttons and the window and releases them.
        /// </summary>
        void ExplorerClose()
        {
            foreach (var button in _buttons)
            {
                button.Click -= Globals.Connect.ClickHandler;
                Utils.DisposeObject(button);
            }
            _buttons.Clear();
            Utils.DisposeObject(_cbbMain);
            _cbbMain = null;

            ((ExplorerEvents_10_Event)_explorer).Close -= ExplorerClose;
            Utils.DisposeObject(_explorer);
            _explorer = null;
            Globals.Connect.ExplorerWrappers.Remove(this);
        }
    }
}
