/*
 * Wraps a chart graph, or only a display name, for a bindable list. Name, tooltip colour, validity
 * flags, joined validation text and a status icon are derived from the graph, and IsActivated
 * reads and writes the graph's own flag. The icon is computed once when the graph is assigned and
 * then returned unchanged, while the other properties read the graph on each access. The
 * IsActivated setter raises no notification, so the owner calls Update to refresh bindings.
 */
using System;
using System.ComponentModel;
using System.Text;
using System.Windows;
using System.Windows.Media;
using System.Windows.Media.Imaging;
using albefen.Mappetizer4ArcGIS.Core;
using albefen.Mappetizer4ArcGIS.Core.Datagraphs;

namespace albefen.Mappetizer4ArcGIS
{
    public class ChartsViewModel : INotifyPropertyChanged
    {
        #region Private vars

        private bool _blnCanActivate = false;
        private bool _blnIsActivated = false;
        private MVGraph _objGraph = null;
        private ImageSource _objTypeImage = null;
        private string _strName = string.Empty;

        #endregion

        #region Constructors

        /// <summary>
        /// For a name-only instance, NewSettings(null) first sets "Unknown", and the name is
        /// assigned afterwards so the given name wins. TypeImage stays null and IsActivated is
        /// false.
        /// </summary>
        public ChartsViewModel(string name, bool doActivate = false)
        {
            NewSettings(null);
            _strName = name;
        }

        public ChartsViewModel(MVGraph graph)
        {
            NewSettings(graph);
        }

        /// <summary>
        /// With a null graph this sets the placeholder name and returns before building an icon.
        /// The IsActivated assignment then changes nothing because there is no graph to write to.
        /// </summary>
        private void NewSettings(MVGraph graph)
        {
            _objGraph = graph;

            if (_objGraph == null)
            {
                _strName = "Unknown";
                IsActivated = false;
                return;
            }

            _strName = _objGraph.Name;

            _objTypeImage = GetTypeImageForGraph(graph);
        }

        #endregion

        #region Public properties

        public string Name
        {
            get
            {
                return _strName;
            }
        }

        public string ToolTipBackground
        {
            get
            {
                // Validity outranks warnings, so red wins when both apply. No graph, or a valid
                // graph without warnings, gives white.
                if (_objGraph != null)
                {
                    if (!_objGraph.Valid)
                    {
                        return "#FA7E19"; // RED
                    }
                    else
                    {
                        if (_objGraph.HasWarnings)
                        {
                            return "#FAF219"; // YELLOW
                        }
                    }
                }
                return "white";
            }
        }

        public bool IsNotValid
        {
            get
            {
                // This counts messages rather than checking Valid, so it can disagree with
                // ValidVisibility.
                return (_objGraph != null) && (_objGraph.ValidationMessages.Count > 0);
            }
        }

        public Visibility ValidVisibility
        {
            get
            {
                // Visible only for a graph whose Valid is true. Hidden is used rather than
                // Collapsed, so the element keeps its layout space.
                if (_objGraph != null)
                {
                    if (_objGraph.Valid)
                    {
                        return Visibility.Visible;
                    }
                    else
                    {
                        return Visibility.Hidden;
                    }
                }
                else
                {
                    return Visibility.Hidden;
                }
            }
        }

        public string ValidationMessages
        {
            get
            {
                if ((_objGraph != null) && (_objGraph.ValidationMessages.Count > 0))
                {
                    int _intCounter;
                    StringBuilder _sbMessages = new StringBuilder();
                    _intCounter = 0;
                    // The first message is appended bare and each later one follows a single line
                    // terminator, so A and B give A, Environment.NewLine, B with no trailing
                    // break.
                    foreach (var _objValidationMessage in _objGraph.ValidationMessages)
                    {
                        if (_intCounter == 0)
                        {
                            _sbMessages.Append(_objValidationMessage.Message);
                        }
                        else
                        {
                            _sbMessages.AppendLine().Append(_objValidationMessage.Message);
                        }
                        _intCounter = checked(_intCounter + 1);
                    }
                    return _sbMessages.ToString();
                }
                else
                {
                    return string.Empty;
                }
            }
        }

        public ImageSource TypeImage
        {
            get
            {
                return _objTypeImage;
            }
        }

        public bool IsActivated
        {
            get
            {
                return _objGraph != null && _objGraph.IsActivated;
            }
            // No PropertyChanged is raised here; call Update after setting so bindings reread the
            // value.
            set
            {
                if (_objGraph != null)
                {
                    _objGraph.IsActivated = value;
                }
            }
        }

        #endregion

        #region Event Handlers

        [field: NonSerialized()]
        public event PropertyChangedEventHandler PropertyChanged;

        #endregion

        #region Protected helper methods

        protected void OnPropertyChanged(string strPropertyName)
        {
            PropertyChangedEventHandler handler = PropertyChanged;
            if (handler != null)
            {
                handler(this, new PropertyChangedEventArgs(strPropertyName));
            }
        }

        #endregion

        #region Public functions

        public void Update()
        {
            this.OnPropertyChanged("IsActivated");
        }

        #endregion

        #region Helper methods

        private BitmapImage GetTypeImageForGraph(MVGraph objGraph)
        {
            BitmapImage objBitmapImage = new BitmapImage();
            Uri imageUri = null;
            // The suffix starts green, warnings make it yellow, and an invalid graph makes it red,
            // overriding yellow. Every graph type, listed or not, resolves to the same
            // .\images\graph plus suffix .png path, so an invalid graph gives graph_red.png.
            string stringSize = "_green";

            if (objGraph.HasWarnings)
            {
                stringSize = "_yellow";
            }
            if (!objGraph.Valid)
            {
                stringSize = "_red";
            }

            imageUri = new Uri(".\\images\\graph" + stringSize + ".png", UriKind.Relative);
            switch (objGraph.GraphType)
            {
                case DatagraphTypeEnum.MVPifGraph:
                    imageUri = new Uri(".\\images\\graph" + stringSize + ".png", UriKind.Relative);
                    break;
                case DatagraphTypeEnum.MVGraphIdentify:
                case DatagraphTypeEnum.MVGraphQuery:
                    imageUri = new Uri(".\\images\\graph" + stringSize + ".png", UriKind.Relative);
                    break;
                case DatagraphTypeEnum.MVGraphWMSQuery:
                    imageUri = new Uri(".\\images\\graph" + stringSize + ".png", UriKind.Relative);
                    break;
                case DatagraphTypeEnum.MVGraphWFSQuery:
                    imageUri = new Uri(".\\images\\graph" + stringSize + ".png", UriKind.Relative);
                    break;
            }
            // UriSource must be set between BeginInit and EndInit for the BitmapImage to load from
            // it.
            objBitmapImage.BeginInit();
            objBitmapImage.UriSource = imageUri;
            objBitmapImage.EndInit();
            return objBitmapImage;
        }

        #endregion
    }
}
