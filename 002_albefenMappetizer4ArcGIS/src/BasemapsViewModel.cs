/*
 * Wraps one map layer, which may be null, for display in a bindable list. Read-only properties
 * derive a name, tooltip colour, joined validation text and a status icon from the layer, while
 * IsActivated and IsSelected write back to the layer or raise page events. A selection change
 * first raises EnableDisableLayerPage(false); for a qualifying layer it then raises ShowLayerPage
 * followed by EnableDisableLayerPage(true). The add and delete commands only raise AddBasemap or
 * DeleteBasemap with this instance as sender, so subscribers make the actual list change.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Text;
using System.Windows.Input;
using System.Windows.Media;
using System.Windows.Media.Imaging;
using albefen.Mappetizer4ArcGIS.Core;
using albefen.Mappetizer4ArcGIS.Core.Layers;

namespace albefen.Mappetizer4ArcGIS
{
    public class BasemapsViewModel : INotifyPropertyChanged
    {
        #region Private vars

        private bool _blnCanActivate = false;
        private bool _blnIsActivated = false;
        private bool _blnIsSelected = false;
        /// <summary>
        /// The wrapped layer. When it is null, Name reports "Unknown", TypeImage is null,
        /// ToolTipBackground is white, and HasValidationMessages and IsActivated are false.
        /// </summary>
        private MVLayer _objLayer = null;
        private ICommand _cmdAddBasemapCommand = null;
        private ICommand _cmdDeleteBasemapCommand = null;

        #endregion

        #region Constructor

        public BasemapsViewModel(MVLayer layer)
        {
            _objLayer = layer;

            // With no layer, assigning IsActivated changes nothing but still raises a TypeImage
            // change. With a layer, CanActivate is set to false, which raises no notification
            // because the field already starts false.
            if (_objLayer == null)
            {
                this.IsActivated = false;
            }
            else
            {
                this.CanActivate = false;
            }
        }

        #endregion

        #region Commands

        public ICommand ItemAddBasemapCommand
        {
            get
            {
                // The command is created on first read and cached, so every binding gets the same
                // command instance.
                if (_cmdAddBasemapCommand == null)
                {
                    _cmdAddBasemapCommand = new RelayCommand(new Action<object>(ExecuteAddBasemap));
                }
                return _cmdAddBasemapCommand;
            }
        }

        private void ExecuteAddBasemap(object param)
        {
            // Copying the delegate to a local first means a subscriber removed between the null
            // check and the call cannot cause a null invocation.
            EventHandler handler = AddBasemap;
            if (handler != null)
            {
                handler(this, new System.EventArgs());
            }
        }

        public ICommand ItemDeleteBasemapCommand
        {
            get
            {
                if (_cmdDeleteBasemapCommand == null)
                {
                    // Delete has a CanExecute predicate, so it is offered only for tile-server
                    // layers whose IsCustom is true.
                    _cmdDeleteBasemapCommand = new RelayCommand(new Action<object>(ExecuteDeleteBasemap), new Predicate<object>(CanExecuteDeleteBasemap));
                }
                return _cmdDeleteBasemapCommand;
            }
        }

        private void ExecuteDeleteBasemap(object param)
        {
            MVMapTileServer _objMapTileServer = _objLayer as MVMapTileServer;
            // This repeats the CanExecute test, so a direct Execute call for a built-in or
            // non-tile-server layer raises nothing.
            if (_objMapTileServer != null && _objMapTileServer.IsCustom)
            {
                EventHandler handler = DeleteBasemap;
                if (handler != null)
                {
                    handler(this, new System.EventArgs());
                }
            }
        }

        private bool CanExecuteDeleteBasemap(object param)
        {
            MVMapTileServer _objMapTileServer = _objLayer as MVMapTileServer;
            return (_objMapTileServer != null && _objMapTileServer.IsCustom);
        }

        #endregion

        #region Public properties

        public string Name
        {
            get
            {
                if (_objLayer == null)
                {
                    return "Unknown";
                }
                else
                {
                    return _objLayer.Name;
                }
            }
        }

        public string ToolTipBackground
        {
            get
            {
                // Validity is checked before warnings, so an invalid layer with warnings shows
                // red. No layer, or a valid layer without warnings, gives white.
                if (_objLayer != null)
                {
                    if (!_objLayer.Valid)
                    {
                        return "#FA7E19"; // RED
                    }
                    else
                    {
                        if (_objLayer.HasWarnings)
                        {
                            return "#FAF219"; // YELLOW
                        }
                    }
                }
                return "white";
            }
        }

        public bool HasValidationMessages
        {
            get
            {
                // This uses the same condition as ValidationMessages, so messages on an inactive
                // layer are neither flagged nor shown.
                return (_objLayer != null) && _objLayer.IsActive && (_objLayer.ValidationMessages.Count > 0);
            }
        }

        public string ValidationMessages
        {
            get
            {
                if (_objLayer != null && (_objLayer.ValidationMessages.Count > 0) && _objLayer.IsActive)
                {
                    int _intCounter;
                    StringBuilder _sbMessages = new StringBuilder();
                    _intCounter = 0;
                    // The counter only separates the first message from the rest. The first is
                    // appended bare, and each later one is written as "\r\n" plus the message,
                    // with AppendLine adding another line terminator after it; messages A and B
                    // give A, \r\n, B, then Environment.NewLine.
                    foreach (var _objValidationMessage in _objLayer.ValidationMessages)
                    {
                        if (_intCounter == 0)
                        {
                            _sbMessages.Append(_objValidationMessage.Message);
                        }
                        else
                        {
                            _sbMessages.AppendLine("\r\n" + _objValidationMessage.Message);
                        }
                        // checked makes the counter throw OverflowException instead of wrapping
                        // past int.MaxValue.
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
                if (_objLayer == null)
                {
                    return null;
                }
                return GetTypeImageForLayer(_objLayer);
            }
        }

        public bool CanActivate
        {
            get
            {
                return _blnCanActivate;
            }
            // The internal setter notifies only on an actual change, so assigning the current
            // value raises nothing.
            internal set
            {
                if (value != _blnCanActivate)
                {
                    _blnCanActivate = value;
                    this.OnPropertyChanged("CanActivate");
                }
            }
        }

        public bool IsActivated
        {
            get
            {
                return (_objLayer != null) && _objLayer.IsActive;
            }
            // Only tile-server layers accept a new state; other layers keep theirs. TypeImage is
            // notified because its colour suffix depends on IsActive, but IsActivated itself is
            // not notified here, which Update covers.
            set
            {
                MVMapTileServer _objMVMapTileServerLayer = _objLayer as MVMapTileServer;
                if (_objMVMapTileServerLayer != null)
                {
                    _objMVMapTileServerLayer.SetIsActive(value);
                }

                this.OnPropertyChanged("TypeImage");
            }
        }

        public bool IsSelected
        {
            get
            {
                return _blnIsSelected;
            }
            set
            {
                if (value != _blnIsSelected)
                {
                    // The layer page is disabled first on every change of value, including
                    // deselection.
                    OnEnableDisableLayerPage(false);

                    MVMapTileServer _objMVMapTileServerLayer = _objLayer as MVMapTileServer;
                    if (_objMVMapTileServerLayer != null)
                    {
                        // The selection flag is stored only for tile-server layers, yet IsSelected
                        // is notified either way.
                        _blnIsSelected = value;
                    }

                    OnPropertyChanged("IsSelected");
                    // If IsSelected is true and the the layer is valid
                    if (_blnIsSelected && (((MVLayer)_objMVMapTileServerLayer).Valid || _objMVMapTileServerLayer.IsCustom))
                    {
                        // The page is shown before it is re-enabled. A custom layer qualifies even
                        // when it is invalid.
                        OnShowLayerPage(this);
                        OnEnableDisableLayerPage(true);
                    }
                }
            }
        }

        public MVLayer Layer
        {
            get
            {
                return _objLayer;
            }
        }

        #endregion

        #region events

        public delegate void EnableDisableLayerPageEventHandler(bool enablePage);
        public event EnableDisableLayerPageEventHandler EnableDisableLayerPage;

        public event EventHandler ShowLayerPage;
        public event EventHandler AddBasemap;
        public event EventHandler DeleteBasemap;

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

        protected void OnShowLayerPage(object sender)
        {
            EventHandler handler = ShowLayerPage;
            if (handler != null)
            {
                handler(sender, new System.EventArgs());
            }
        }

        protected void OnEnableDisableLayerPage(bool enablePage)
        {
            EnableDisableLayerPageEventHandler handler = EnableDisableLayerPage;
            if (handler != null)
            {
                handler(enablePage);
            }
        }

        #endregion

        #region Friend methods

        /// <summary>
        /// This is needed because the IsActivated setter never raises its own change notification.
        /// </summary>
        internal void Update()
        {
            this.OnPropertyChanged("IsActivated");
        }

        #endregion

        #region Private Helpers

        /// <summary>
        /// Builds one new view model per layer in input order and returns them read-only; an empty
        /// list yields an empty collection.
        /// </summary>
        private ReadOnlyCollection<BasemapsViewModel> GetLayersForTreeview(IList<MVLayer> lstLayers)
        {
            List<BasemapsViewModel> lstTreeViewLayer = new List<BasemapsViewModel>();
            foreach (MVLayer objLayer in lstLayers)
            {
                BasemapsViewModel _objNewTreeViewLayer = new BasemapsViewModel(objLayer);
                lstTreeViewLayer.Add(_objNewTreeViewLayer);
            }
            return new ReadOnlyCollection<BasemapsViewModel>(lstTreeViewLayer);
        }

        private BitmapImage GetTypeImageForLayer(MVLayer objLayer)
        {
            BitmapImage objBitmapImage = new BitmapImage();
            Uri imageUri = null;
            string stringSize = string.Empty;

            // Inactive layers keep an empty suffix and get the plain icon. For active layers, red
            // overrides yellow and yellow overrides green, and yellow here depends on the message
            // count rather than HasWarnings. Example: an active layer with two messages and Valid
            // false gives "_red" and .\images\wmslayer_red.png.
            if (objLayer.IsActive)
            {
                stringSize = "_green";
                if (objLayer.ValidationMessages.Count > 0)
                {
                    stringSize = "_yellow";
                }
                if (!objLayer.Valid)
                {
                    stringSize = "_red";
                }
            }

            // The six listed layer kinds share the wmslayer icon; any other type falls back to the
            // default icon with the same suffix.
            switch (objLayer.LayerType)
            {
                case LayerTypeEnum.MVWmsServerLayer:
                case LayerTypeEnum.MVMapTileServer:
                case LayerTypeEnum.MVArcGisOnlineBasemapLayer:
                case LayerTypeEnum.MVBingMapServerBasemapLayer:
                case LayerTypeEnum.MVOpenStreetMapBasemapLayer:
                case LayerTypeEnum.MVMappetizerBasemapLayer:
                    imageUri = new Uri(".\\images\\wmslayer" + stringSize + ".png", UriKind.Relative);
                    break;
                default:
                    imageUri = new Uri(".\\images\\default" + stringSize + ".png", UriKind.Relative);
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
