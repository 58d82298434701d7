/*
 * Code-behind for the indexing step that manages the job's list of index fields. Each field is
 * edited in an IndexFieldMainWindow dialog, and the fields are kept numbered from 1 in list order.
 * Every handler reads and writes the job held by WizardReferences.UserSettingsRef, so that
 * reference must be set before this control is used. Each handler ends by refreshing FieldsList so
 * the list shows the change.
 */
using Simple.ControlLibrary.Wizard.Models;
using System;
using System.IO;
using System.Windows;
using System.Windows.Controls;
using System.Xml.Serialization;

namespace Simple.Settings.Wizard
{
    public partial class WizardIndexingFileNaming : UserControl
    {
        public WizardIndexingFileNaming()
        {
            InitializeComponent();
            this.Instructions.Text = "Index fields are used to label documents. Select the 'Folder' & 'Filename' boxes to organize & name output files using field types. Preview output file names below.";
        }

        private Job Job { get { return WizardReferences.UserSettingsRef.ConfigFile.Job; } }

        private void AddField_Click(object sender, RoutedEventArgs e)
        {
            // A new field takes the next number, so with three fields it gets 4. It is added to
            // the list only if the dialog is not cancelled.
            var field = new IndexField { Number = Job.Index.FieldList.Count + 1 };
            if (EditField(field))
                Job.Index.FieldList.Add(field);
            FieldsList.Items.Refresh();
        }

        /// <summary>
        /// The field wizard edits a copy, which replaces the field only when it is not cancelled.
        /// </summary>
        private void EditField_Click(object sender, RoutedEventArgs e)
        {
            int i = FieldsList.SelectedIndex;
            if (i < 0)
                return;
            // An XML serialize and deserialize round trip gives a separate IndexField object, so
            // changes made in a cancelled dialog never reach the stored field.
            var serializer = new XmlSerializer(typeof(IndexField));
            var text = new StringWriter();
            serializer.Serialize(text, Job.Index.FieldList[i]);
            var field = (IndexField)serializer.Deserialize(new StringReader(text.ToString()));
            if (EditField(field))
                Job.Index.FieldList[i] = field;
            FieldsList.Items.Refresh();
        }

        private void RemoveField_Click(object sender, RoutedEventArgs e)
        {
            if (FieldsList.SelectedIndex < 0)
                return;
            Job.Index.FieldList.RemoveAt(FieldsList.SelectedIndex);
            // Renumbering keeps the numbers contiguous: removing the second of fields 1, 2 and 3
            // leaves 1 and 2.
            for (int i = 0; i < Job.Index.FieldList.Count; i++)
                Job.Index.FieldList[i].Number = i + 1;
            FieldsList.Items.Refresh();
        }

        private bool EditField(IndexField field)
        {
            var dlg = new IndexFieldMainWindow(field, Job.Database) { Owner = Window.GetWindow(this) };
            dlg.ShowDialog();
            return !dlg.IsCanceled;
        }

        private void Bookmarks_Click(object sender, RoutedEventArgs e)
        {
            new PDFBookmarkDialog(Job.Index) { Owner = Window.GetWindow(this) }.ShowDialog();
        }
    }
}
