/*
 * Runs the method that a document's MethodDef names. It loads the first Base subclass found in the
 * configured assembly next to the executable and initializes it with the document and the root
 * drive. It then builds the string arguments, picks a public method by name and argument count,
 * converts the strings to the parameter types and invokes it. The Outlook appointment call is
 * routed through a dialog instead. Progress messages are posted before opening, before running and
 * after finishing.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Reflection;
using System.Windows.Forms;
using SmartFilesCommon;
using Solrivex.Common;
using Solrivex.Reflection;

namespace SmartFiles
{
    /// <summary>
    /// Führt die Methode (MethodDef) des gewählten Dokuments im Teil aus, den sie nennt
    /// </summary>
    public static class Execute
    {
        /// <summary>
        /// Erzeugt die Methods-Klasse aus FileToOpen im Programmverzeichnis und ruft MethodName auf:
        /// zuerst ParamSql (falls gefüllt), dann die Arguments, mit ersetzten Platzhaltern
        /// </summary>
        public static void DoWork(DocumentInformation documentInformation, ProgressScreen progressScreen, SmartFilesSettings settings)
        {
            // Only the first document is used, so callers must pass at least one entry.
            // GetWorkingDocumentInformation returns exactly one on success.
            SmartFilesCommon.File file = documentInformation.Documents[0];
            MethodDef method = file.Method;

            progressScreen.UpdateProgressBar(new UpdateEvent(string.Format("Die Datei '{0}' wird geöffnet...", file.FileName)));

            string assemblyPath = Path.Combine(Application.StartupPath, method.FileToOpen);
            Base methods = AssemblyHelper.CreateObjectHavingDirectBaseType(assemblyPath, typeof(Base)) as Base;
            if (methods == null)
            {
                throw new SolrivexCommonException(string.Format("In '{0}' wurde keine Klasse von SmartFilesCommon.Base gefunden!", assemblyPath));
            }
            methods.Initialize(documentInformation, settings.RootDrive);

            List<string> arguments = new List<string>();
            // ParamSql, when filled, becomes the first parameter and the Arguments follow it. So a
            // method that takes SQL plus two arguments needs three parameters.
            if (CheckValue.CheckIfValueFilled(method.ParamSql))
            {
                arguments.Add(method.ParamSql);
            }
            if (method.Arguments != null)
            {
                arguments.AddRange(method.Arguments);
            }

            MethodInfo methodInfo = null;
            // Names are compared case-sensitively, and overloads are told apart only by parameter
            // count. If several share that count, the last one that GetMethods lists wins.
            foreach (MethodInfo candidate in methods.GetType().GetMethods())
            {
                if (candidate.Name == method.MethodName && candidate.GetParameters().Length == arguments.Count)
                {
                    methodInfo = candidate;
                }
            }
            if (methodInfo == null)
            {
                throw new SolrivexCommonException(string.Format("Die Methode '{0}' mit {1} Argument(en) gibt es in '{2}' nicht!", method.MethodName, arguments.Count, assemblyPath));
            }

            ParameterInfo[] parameters = methodInfo.GetParameters();
            object[] values = new object[arguments.Count];
            for (int i = 0; i < values.Length; i++)
            {
                // Every argument has both placeholders replaced before conversion. For example,
                // "%#ROOTDRIVE#%Daten" with root drive "D:\" becomes "D:\Daten".
                string argument = arguments[i].Replace("%#ROOTDRIVE#%", settings.RootDrive).Replace("%#APPDIR#%", Application.StartupPath);
                // Conversion uses the invariant culture, so "3.5" becomes 3.5 for a double
                // parameter in any locale. A string that does not fit the type throws here, before
                // anything runs.
                values[i] = Convert.ChangeType(argument, parameters[i].ParameterType, CultureInfo.InvariantCulture);
            }

            progressScreen.UpdateProgressBar(new UpdateEvent(string.Format("{0} wird ausgeführt...", method.MethodName)));
            try
            {
                SmartFilesOutlook.Methods outlook = methods as SmartFilesOutlook.Methods;
                // The Outlook case bypasses reflection. Its three values are read as strings, and
                // the third one is the calendar category.
                if (outlook != null && method.MethodName == "CreateAnAppointment" && values.Length == 3)
                {
                    CreateAppointments(outlook, values, settings);
                }
                else
                {
                    methodInfo.Invoke(methods, values);
                }
            }
            catch (TargetInvocationException ex)
            {
                // Reflection wraps exceptions from the invoked method, so the inner exception is
                // passed on. Exceptions from CreateAppointments are not wrapped this way and
                // propagate unchanged.
                throw new SolrivexCommonException(string.Format("Fehler beim Ausführen von '{0}'!", method.MethodName), ex.InnerException);
            }
            progressScreen.UpdateProgressBar(new UpdateEvent("Verarbeitung abgeschlossen"));
        }

        /// <summary>
        /// Zeigt die Termingruppen der Kategorie; löscht die angehakten und legt die neuen Termine an,
        /// wie der Benutzer es wählt
        /// </summary>
        private static void CreateAppointments(SmartFilesOutlook.Methods outlook, object[] values, SmartFilesSettings settings)
        {
            string category = (string)values[2];
            using (OutlookCalendarForm calendarForm = new OutlookCalendarForm(settings.Opacity))
            {
                calendarForm.checkBoxHinzufügen.Text = calendarForm.checkBoxHinzufügen.Text.Replace("%#CAT#%", category);
                calendarForm.listViewOutlookItems.Items.Clear();
                // Each list row keeps its OutlookEntry in Tag, so the rows the user checks can be
                // mapped back to their entries after the dialog closes.
                foreach (OutlookEntry entry in outlook.GetCalendarItems(category))
                {
                    ListViewItem item = new ListViewItem(entry.Description);
                    item.Tag = entry;
                    calendarForm.listViewOutlookItems.Items.Add(item);
                }
                calendarForm.ShowDialog();

                // Deleting runs before adding, and the two choices are independent. The user may
                // delete only, add only, do both or do neither. Every OutlookItem of each checked
                // group is deleted.
                if (calendarForm.DeleteSelected)
                {
                    foreach (ListViewItem item in calendarForm.listViewOutlookItems.CheckedItems)
                    {
                        foreach (OutlookItem outlookItem in ((OutlookEntry)item.Tag).ListItems)
                        {
                            outlook.DeleteEntry(outlookItem);
                        }
                    }
                }
                if (calendarForm.AddNew)
                {
                    outlook.CreateAnAppointment((string)values[0], (string)values[1], category);
                }
            }
        }
    }
}
