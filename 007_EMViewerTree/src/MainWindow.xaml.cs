using System;
using System.Collections.Generic;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using EMViewerViewModel.ViewModel;
using Microsoft.Win32;
using static EMViewerViewModel.ViewModel.CommandControl;

namespace EMViewerTree
{
    /// <summary>
    /// The main window: a menu of the commands CommandControl allows, the PBS and global
    /// cost-object trees, the WBS tree that takes drops, and the mapping grid. Every job runs in
    /// the view-models; the window only asks the user for files and percentages.
    /// </summary>
    public partial class MainWindow : Window
    {
        private readonly MainWindowViewModel vm;
        private readonly MapperViewModel mapper;

        public MainWindow(MainWindowViewModel viewModel)
        {
            InitializeComponent();
            vm = viewModel;
            mapper = new MapperViewModel(vm);
            DataContext = vm;
            MappingGrid.Initialize(vm);

            vm.ManageMenusEvent += (s, e) => BuildMenu(e.cc);
            vm.DisplayMsgEvent += (s, e) => MessageBox.Show(this, e.Msg, "EMViewer");
            mapper.DisplayMessageEvent += (s, e) => MessageBox.Show(this, e.Msg, "EMViewer");
            vm.HideGenericCOsTabEvent += (s, e) => GcoTab.Visibility = e.Hide ? Visibility.Collapsed : Visibility.Visible;
            vm.GetNewTPMapFileNameEvent += (s, e) =>
            {
                string f = e.Msg == "New" ? AskSave("Map files|*.tpmap") : AskOpen("Map files|*.tpmap");
                if (f == null) return;
                if (e.Msg == "New") vm.NewTPMap(f); else vm.OpenTPMap(f);
                MappingGrid.Update();
            };
            vm.SaveAsTPMapFileNameEvent += (s, e) => { string f = AskSave("Map files|*.tpmap"); if (f != null) vm.SaveAsTPMap(f); };
            vm.GetNewWbsFileNameEvent += (s, e) =>
            {
                string f = AskOpen("WBS files|*.csv;*.xlsx;*.xls");
                if (f == null) return;
                vm.ImportWbs(f, e.Msg == EMViewerLib.Domain.TPProject.MappingText);
                MappingGrid.Update();
            };
            vm.GetUserToSelectProjectEvent += (s, e) =>
            {
                string f = AskOpen("TruePlanning projects|*.tpp");
                if (f != null) vm.OpenTruePlanningProject(new EMViewerLib.Domain.TPProjectDetails { Name = System.IO.Path.GetFileNameWithoutExtension(f), FileName = f, TPVersion = vm.GetLastUsedVersion() });
            };
            vm.ExportResultDataToExcelEvent += (s, e) => { string f = AskSave("Workbooks|*.xlsx"); if (f != null) vm.ExportResults(f); };
            vm.ExportWBSDataToExcelEvent += (s, e) => { string f = AskSave("Workbooks|*.xlsx"); if (f != null) vm.ExportWbs(f); };
            vm.ExportMappingDataToExcelEvent += (s, e) => { string f = AskSave("Workbooks|*.xlsx"); if (f != null) vm.ExportMapping(f); };
            vm.SaveExternalProductFileNameEvent += (s, e) => { string f = AskSave("*." + e.ep.Extension + "|*." + e.ep.Extension); if (f != null) vm.ExportToProduct(e.ep, f); };
            vm.GetExternalProductFileNameEvent += (s, e) => { string f = AskOpen("*." + e.ep.Extension + "|*." + e.ep.Extension); if (f != null) vm.ImportFromProduct(e.ep, f); };
            vm.LaunchAboutEvent += (s, e) => new AboutForm("No licence", AppDomain.CurrentDomain.BaseDirectory).ShowDialog();
            vm.ExitEvent += (s, e) => Close();

            mapper.LaunchPercentDlgEvent += (s, e) => AskPercent();
            mapper.LaunchDetailedPercentDlgEvent += (s, e) => AskPercent();
            mapper.LaunchDetailedResPercentDlgEvent += (s, e) => AskPercent();
            mapper.IncludeChildrenDlgEvent += (s, e) =>
            {
                ClearMappingConfirm dlg = new ClearMappingConfirm(this);
                dlg.DisplayIncludeChildren(true);
                dlg.ShowDialog();
                if (!dlg.isCancled) mapper.CompleteDrop(100, 100, false, 0, dlg.incChildren);
            };

            BuildMenu(vm.GetMenu());
        }

        private void BuildMenu(List<Commands> commands)
        {
            MainMenu.Items.Clear();
            foreach (Commands cmd in commands)
            {
                MenuItem item = new MenuItem { Header = cmd.ToString() };
                Commands c = cmd;
                item.Click += (s, e) => RunMenuCommand(c);
                MainMenu.Items.Add(item);
            }
        }

        private void RunMenuCommand(Commands cmd)
        {
            if (cmd == Commands.CreatePattern) new PatternCreate(this) { DataContext = mapper }.ShowDialog();
            else if (cmd == Commands.ApplyPattern) new PatternApply(this) { DataContext = mapper }.ShowDialog();
            else if (cmd == Commands.EditMapping || cmd == Commands.MappingWorksheet) MappingGrid.Update();
            else vm.RunCommand(cmd);
        }

        private void AskPercent()
        {
            ActivityPercentage dlg = new ActivityPercentage(this);
            dlg.ShowDialog();
            if (!dlg.UserCanceled) mapper.CompleteDrop(dlg.PercentValue, dlg.PercentValue, false, 0, false);
        }

        private string AskOpen(string filter)
        {
            OpenFileDialog dlg = new OpenFileDialog { Filter = filter };
            return dlg.ShowDialog(this) == true ? dlg.FileName : null;
        }

        private string AskSave(string filter)
        {
            SaveFileDialog dlg = new SaveFileDialog { Filter = filter };
            return dlg.ShowDialog(this) == true ? dlg.FileName : null;
        }

        private void Source_PreviewMouseMove(object sender, MouseEventArgs e)
        {
            TreeView tree = (TreeView)sender;
            if (e.LeftButton == MouseButtonState.Pressed && tree.SelectedItem != null)
                DragDrop.DoDragDrop(tree, new DataObject(typeof(object), tree.SelectedItem), DragDropEffects.Copy);
        }

        private void WbsTreeView_Drop(object sender, DragEventArgs e)
        {
            FrameworkElement fe = e.OriginalSource as FrameworkElement;
            WbsElementViewModel target = fe == null ? null : fe.DataContext as WbsElementViewModel;
            if (target == null) return;
            mapper.PatternMode = false;
            mapper.Drop(e.Data.GetData(typeof(object)), target.UniqueId);
            MappingGrid.Update();
        }

        protected override void OnClosing(System.ComponentModel.CancelEventArgs e)
        {
            if (vm.IsDirty())
            {
                MessageBoxResult r = MessageBox.Show(this, "Save the changes to the map?", "EMViewer", MessageBoxButton.YesNoCancel);
                MainWindowViewModel.UserWantsToSaveState answer = r == MessageBoxResult.Yes ? MainWindowViewModel.UserWantsToSaveState.Save
                    : r == MessageBoxResult.No ? MainWindowViewModel.UserWantsToSaveState.DontSave : MainWindowViewModel.UserWantsToSaveState.Cancel;
                if (!mapper.AllowExit(answer)) e.Cancel = true;
            }
            base.OnClosing(e);
        }
    }
}
