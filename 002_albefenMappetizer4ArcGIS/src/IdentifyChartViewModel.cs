/*
 * Backs a modal dialog that edits a feature layer's identify chart settings. The constructor
 * copies the layer's numeric fields into selectable entries, ticked when their ID is already in
 * the stored chart value field IDs. It also lists the supported chart type names and copies the
 * current chart type and axis labels. ShowDialog creates the view, makes this object its
 * DataContext and shows it modally. EndCommand then either writes the edits back into the layer's
 * IdentifySettings (parameter "ok") or discards them, and closes the view in both cases, so
 * ShowDialog must have run before the command executes.
 */
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Windows;
using System.Windows.Input;
using albefen.Mappetizer4ArcGIS.Core;
using albefen.Mappetizer4ArcGIS.Core.Tools;
using albefen.Mappetizer4ArcGIS.Core.Layers;
using albefen.Mappetizer4ArcGIS.Core.Attributes;
using System;

namespace albefen.Mappetizer4ArcGIS
{
    /* Class tipo: VIEW MODEL (Parte logica legata alle View)
     * */
    public class IdentifyChartViewModel : INotifyPropertyChanged
    {
        #region dichiarazioni

        #region binding to View

        private ICommand _cmdEndCommand;

        private ObservableCollection<SelectableFieldInfo> _lstFields;
        private List<string> _lstChartTypes;
        private MVFeatureLayer _objMVFeatureLayer;

        private IdentifyChartView _objIdentifyChartView;

        private string _strChartType;
        private string _BottomAxis;
        private string _LeftAxis;
        #endregion

        #endregion

        #region binding

        public ICommand EndCommand
        {
            get
            {
                if ((this._cmdEndCommand == null))
                {
                    // Built on first access and cached, so the view always binds to the same
                    // command instance; CanExecuteEnd decides whether the button is enabled.
                    this._cmdEndCommand = new RelayCommand(new Action<object>(this.ExecuteEnd), new Predicate<object>(this.CanExecuteEnd));
                }
                return _cmdEndCommand;
            }
        }

        public  ReadOnlyCollection<SelectableFieldInfo> Fields
        {
            get
            {
                // A fresh read-only wrapper over the live list on every get, so the view can
                // toggle IsSelected on entries but cannot add or remove them.
                return new ReadOnlyCollection<SelectableFieldInfo>(_lstFields);
            }
        }

        public  ReadOnlyCollection<string> ChartTypes
        {
            get
            {
                return new ReadOnlyCollection<string>(_lstChartTypes);
            }
        }

        public  string ChartType
        {
            get
            {
                return _strChartType;
            }
            set
            {
                _strChartType = value;
                // Only TitleIsEnabled is announced, because its value is derived from the chart
                // type and the view has to re-read it.
                OnPropertyChanged("TitleIsEnabled");
            }
        }

        public string BottomAxis
        {
            get
            {
                return _BottomAxis;
            }
            set
            {
                // No change notification is raised for the axis labels, which only flow from the
                // view into this object.
                _BottomAxis = value;
            }
        }

        public string LeftAxis
        {
            get
            {
                return _LeftAxis;
            }
            set
            {
                _LeftAxis = value;
            }
        }

        public  bool TitleIsEnabled
        {
            get
            {
                string chartType = this.ChartType;

                // Compares enum names as strings. SimpleTable disables the title; any other name,
                // including null, enables it.
                if (chartType == Enum.GetName(typeof(DatagraphTypeEnum), DatagraphTypeEnum.SimpleTable))
                {
                    return false;
                }
                else
                {
                    return true;
                }
            }
        }

        #endregion
        
        #region costruttori
        public IdentifyChartViewModel(MVFeatureLayer featureLayer)
        {
            MVFieldInfo MVFieldInfo;
            SelectableFieldInfo objSelectableFieldInfo;
            DatagraphTypeEnum value;

            this._lstChartTypes = new List<string>();

            this._lstFields = new ObservableCollection<SelectableFieldInfo>();
            foreach (MVFieldInfo tempLoopVar_MVFieldInfo in featureLayer.Fields())
            {
                MVFieldInfo = tempLoopVar_MVFieldInfo;
                // Only double, integer and small integer fields become entries. For fields Name
                // (text) and Area (double), only Area is listed.
                switch (MVFieldInfo.ValueType)
                {
                    case (FieldValueTypeEnum.TypeDouble):
                    case (FieldValueTypeEnum.TypeInteger):
                    case (FieldValueTypeEnum.TypeSmallInteger):

                        objSelectableFieldInfo = new SelectableFieldInfo();
                        // Pre-ticks fields the layer already charts, so reopening the dialog shows
                        // the last saved choice.
                        if (featureLayer.IdentifySettings.ChartValueFieldIDs.Contains(MVFieldInfo.ID))
                        {
                            objSelectableFieldInfo.IsSelected = true;
                        }
                        else
                        {
                            objSelectableFieldInfo.IsSelected = false;
                        }
                        objSelectableFieldInfo.FieldInfo = MVFieldInfo;

                        this._lstFields.Add(objSelectableFieldInfo);
                        break;
                }
            }

            foreach (DatagraphTypeEnum value_tempVar in Enum.GetValues(typeof(DatagraphTypeEnum)))
            {
                value = value_tempVar;
                // Chart types not supported by IdentifyTool are left out of the list, in the order
                // Enum.GetValues returns them.
                if (IdentifyTool.IsDatagraphSupported(value))
                {
                    this._lstChartTypes.Add(Enum.GetName(typeof(DatagraphTypeEnum), value));
                }
            }

            // Set through the property rather than the field. The TitleIsEnabled notification
            // finds no handler yet, since the view is not attached.
            this.ChartType = Enum.GetName(typeof(DatagraphTypeEnum), featureLayer.IdentifySettings.ChartType);

            this.LeftAxis = featureLayer.IdentifySettings.LeftAxisLabel;
            this.BottomAxis = featureLayer.IdentifySettings.BottomAxisLabel;

            // Kept so ExecuteEnd can write the edited values back to this layer.
            this._objMVFeatureLayer = featureLayer;
        }
        #endregion

        #region metodi generali

        public void ShowDialog()
        {
            this._objIdentifyChartView = new IdentifyChartView();
            this._objIdentifyChartView.DataContext = this;
            this._objIdentifyChartView.ShowDialog();
        }
        #endregion

        #region gestione binding

        #region PropertyChanged

        protected void OnPropertyChanged(string strPropertyName)
        {
            PropertyChangedEventHandler handler = this.PropertyChanged;
            if (handler != null)
            {
                handler(this, new System.ComponentModel.PropertyChangedEventArgs(strPropertyName));
            }
        }

        public event PropertyChangedEventHandler PropertyChanged;

        #endregion

        private bool CanExecuteEnd(object param)
        {
            // The parameter match is case-insensitive. "OK" is allowed only while at least one
            // field is ticked; any other parameter, such as cancel, is always allowed.
            if (param.ToString().ToLower() == "ok")
            {
                foreach (SelectableFieldInfo objSelectableFieldInfo in this._lstFields)
                {
                    if (objSelectableFieldInfo.IsSelected)
                    {
                        return true;
                    }
                }
                return false;
            }
            return true;
        }

        private void ExecuteEnd(object param)
        {
            SelectableFieldInfo objSelectableFieldInfo;
            if (param.ToString().ToLower() == "ok")
            {
                // Parses the chosen name back to the enum. The round trip holds because every
                // listed name came from Enum.GetName.
                this._objMVFeatureLayer.IdentifySettings.ChartType = ((DatagraphTypeEnum)Enum.Parse(typeof(DatagraphTypeEnum), this.ChartType));
                // Clearing before re-adding makes the stored IDs match exactly the ticked entries,
                // in Fields order, with no leftovers from earlier saves.
                this._objMVFeatureLayer.IdentifySettings.ChartValueFieldIDs.Clear();

                foreach (SelectableFieldInfo tempLoopVar_objSelectableFieldInfo in this._lstFields)
                {
                    objSelectableFieldInfo = tempLoopVar_objSelectableFieldInfo;
                    if (objSelectableFieldInfo.IsSelected)
                    {
                        this._objMVFeatureLayer.IdentifySettings.ChartValueFieldIDs.Add(objSelectableFieldInfo.FieldInfo.ID);
                    }
                }
                this._objMVFeatureLayer.IdentifySettings.LeftAxisLabel = this.LeftAxis;
                this._objMVFeatureLayer.IdentifySettings.BottomAxisLabel = this.BottomAxis;
            }

            // Runs on both paths, so cancelling closes the dialog without touching the layer's
            // settings.
            this._objIdentifyChartView.Close();
        }
        #endregion
    }
}
