/*
 * Loads an HTML page from the http, https or file address held in HtmlSourceSelectorViewModel,
 * collects its input, select and textarea elements into that view model's HtmlSourceInputNodes and
 * marks the source valid when any such element exists. GetUrisData normalizes the typed address
 * first, then loads, filters and reports every problem through ShowError instead of throwing.
 * GetFormControlNamesByNode offers candidate control names for one collected node, taken from its
 * label, id and name.
 */
namespace DalnoFen.AppTransformer.Usercontrol.Helper
{
    using System;
    using System.Collections.Generic;
    using System.Windows;

    using DalnoFen.AppTransformer.Usercontrol.ViewModels;
    using HtmlAgilityPack;

    internal class HtmlSourceSelectorHelper
    {
        private readonly MainViewModel mainViewModel;

        public HtmlSourceSelectorHelper(MainViewModel mainViewModel)
        {
            this.mainViewModel = mainViewModel;
        }

        /// <summary>
        /// Holt sich den DOM der angegebenen URL und ermittelt die einzelnen HTML Eingabeelemente
        /// </summary>
        internal void GetUrisData()
        {
            HtmlDocument htmlDoc = new HtmlDocument();
            // Runs before validation, so a bare address without a scheme is tried as http; the
            // corrected value is stored back in the view model.
            CheckURI4StupidUserInput();
            try
            {
                if (!string.IsNullOrEmpty(mainViewModel.HtmlSourceSelectorViewModel.HtmlSourceUri) &&
                                             Uri.TryCreate(mainViewModel.HtmlSourceSelectorViewModel.HtmlSourceUri, UriKind.Absolute, out var uri))
                {
                    // Any other absolute scheme leaves htmlDoc as the empty new document, which
                    // ends in the no-input-elements message.
                    if (uri.Scheme == Uri.UriSchemeHttp || uri.Scheme == Uri.UriSchemeHttps)
                    {
                        var htmlWeb = new HtmlWeb();
                        htmlDoc = htmlWeb.Load(string.Format("{0}", uri.AbsoluteUri));
                    }
                    else if (uri.Scheme == Uri.UriSchemeFile)
                    {
                        // AbsolutePath is percent-decoded so that a path with spaces written as
                        // %20 is found on disk.
                        htmlDoc.Load(string.Format("{0}", Uri.UnescapeDataString(uri.AbsolutePath)));
                    }

                    if (htmlDoc != null)
                    {
                        // Matches the three element kinds at any depth in document order;
                        // SelectNodes gives null, not an empty collection, when nothing matches.
                        var htmlNodes = htmlDoc.DocumentNode.SelectNodes("//input | //select | //textarea");

                        // Cleared before the result is checked, so a page without inputs leaves
                        // the list empty while IsHtmlSourceValid keeps its earlier value.
                        mainViewModel.HtmlSourceSelectorViewModel.HtmlSourceInputNodes.Clear();

                        if (htmlNodes != null && htmlNodes.Count > 0)
                        {
                            foreach (var node in htmlNodes)
                            {
                                // Inputs are kept only with a non-empty type attribute, so an
                                // input without type is skipped; select and textarea are kept
                                // regardless.
                                if (node.GetAttributeValue("type", string.Empty) != string.Empty)
                                {
                                    mainViewModel.HtmlSourceSelectorViewModel.HtmlSourceInputNodes.Add(node);
                                }
                                else if (node.Name == "select")
                                {
                                    mainViewModel.HtmlSourceSelectorViewModel.HtmlSourceInputNodes.Add(node);
                                }
                                else if (node.Name == "textarea")
                                {
                                    mainViewModel.HtmlSourceSelectorViewModel.HtmlSourceInputNodes.Add(node);
                                }
                            }
                            // Set once any of the three kinds was found, even if the filter above
                            // kept none.
                            mainViewModel.HtmlSourceSelectorViewModel.IsHtmlSourceValid = true;
                        }
                        else
                        {
                            ShowError("Die URL beinhaltet keine Eingabeelemente, die verarbeitet werden können.\nBitte geben Sie eine andere URL ein.");
                        }
                    }
                    else
                    {
                        ShowError("Erstellung des HTML Dokumentes nicht möglich.");
                    }
                }
                else
                {
                    ShowError("Die URL ist ungültig.\nBitte geben Sie eine andere URL ein.");
                }
            }
            catch (Exception ex)
            {
                // Load and parse errors, e.g. an unreachable host or missing file, are shown and
                // not rethrown.
                ShowError(ex.Message);
            }
        }

        /// <summary>
        /// The message is queued on the UI thread, owned by the window of the control, and the
        /// caller does not wait for it to close.
        /// </summary>
        private void ShowError(string message)
        {
            Application.Current.Dispatcher.BeginInvoke(new Action(() =>
            {
                MessageBox.Show(Window.GetWindow(mainViewModel.AppTransformer_UserControl), message, "Auto-Creator", MessageBoxButton.OK, MessageBoxImage.Error);
            }));
        }

        /// <summary>
        /// Prüft auf eine gültige Eingabe der URL seitens des Anwenders. Wird ein http- fehlend, ergänzt es dieses automatisch.
        /// </summary>
        private void CheckURI4StupidUserInput()
        {
            if (mainViewModel.HtmlSourceSelectorViewModel.HtmlSourceUri != null)
            {
                // Only the presence of :// is tested; a null address stays null and is later
                // rejected as invalid.
                if (!mainViewModel.HtmlSourceSelectorViewModel.HtmlSourceUri.Contains("://"))
                {
                    mainViewModel.HtmlSourceSelectorViewModel.HtmlSourceUri = string.Format("http://{0}",
                        mainViewModel.HtmlSourceSelectorViewModel.HtmlSourceUri);
                }
            }
        }

        /// <summary>
        /// Ermittelt seitens der HTML-Node die dazugehörigen FormControl-Namen für das Auffüllen der TextBoxen
        /// </summary>
        /// <param name="node"></param>
        /// <returns></returns>
        internal List<string> GetFormControlNamesByNode(HtmlNode node)
        {
            var result = new List<string>();
            // A radio button offers only its name, which the buttons of a group share; a radio
            // without name yields one empty string.
            if (node.GetAttributeValue("type", string.Empty) == "radio")
            {
                result.Add(node.GetAttributeValue("name", string.Empty));
            }
            else
            {
                // Labels are searched in the node's whole document; only the first label whose for
                // attribute equals the node's id is used.
                var labels = node.OwnerDocument.DocumentNode.SelectNodes("//label");
                if (labels != null)
                {
                    foreach (var label in labels)
                    {
                        if (label.Attributes.Contains("for"))
                        {
                            var attr = label.Attributes["for"].Value;
                            if (node.Id == attr)
                            {
                                result.Add(label.InnerText.Trim());
                                break;
                            }
                        }
                    }
                }
                // Results come as label text, id, name, e.g. id email, name mail and a label for
                // email reading " E-Mail " give E-Mail, email, mail; equal id and name give the
                // same entry twice.
                if (!string.IsNullOrEmpty(node.GetAttributeValue("id", string.Empty)))
                {
                    result.Add(node.GetAttributeValue("id", string.Empty));
                }
                if (!string.IsNullOrEmpty(node.GetAttributeValue("name", string.Empty)))
                {
                    result.Add(node.GetAttributeValue("name", string.Empty));
                }
            }
            return result;
        }
    }
}
