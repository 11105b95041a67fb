/*
 * Holds the caution state of one item for a WPF view: the chosen caution, a free-text comment,
 * whether the picker is open, and the five selectable caution levels. Changing the caution while
 * the picker is open closes the picker, and changing the comment marks the owning CallDetailsVM as
 * needing a save. The constructor must store that owner before it sets the bound values, because
 * both change callbacks write to it. CautionVM carries a single integer level.
 */
using System.Collections.ObjectModel;
using System.Windows;
using Core.Model;

namespace Interface.ViewModel
{
  public class CautionsVM : ViewModelBase
  {
    /// <summary>
    /// The callback runs only when the value actually changes. A pick made while the picker is open
    /// closes it and flags a save. A change made while the picker is closed flags nothing.
    /// </summary>
    public static readonly DependencyProperty CautionProperty = DependencyProperty.Register("Caution", typeof(CautionVM), typeof(CautionsVM), new PropertyMetadata(null, new PropertyChangedCallback((s, e) =>
    {
      var vm = (CautionsVM)s;
      if(vm != null &&
        vm.ShowCautionPicker)
      {
        vm.ShowCautionPicker = false;
        vm._callDetailsVM.RequiresSave = true;
      }
    })));
    public CautionVM Caution
    {
      get { return (CautionVM)this.GetValue(CautionProperty); }
      set { this.SetValue(CautionProperty, value); }
    }

    public static readonly DependencyProperty ShowCautionPickerProperty = DependencyProperty.Register("ShowCautionPicker", typeof(bool), typeof(CautionsVM), new PropertyMetadata(false));
    public bool ShowCautionPicker
    {
      get { return (bool)this.GetValue(ShowCautionPickerProperty); }
      set { this.SetValue(ShowCautionPickerProperty, value); }
    }

    public static readonly DependencyProperty CautionPickerCommandProperty = DependencyProperty.Register("CautionPickerCommand", typeof(MvvmCommand), typeof(CautionsVM));
    public MvvmCommand CautionPickerCommand
    {
      get { return (MvvmCommand)this.GetValue(CautionPickerCommandProperty); }
      set { this.SetValue(CautionPickerCommandProperty, value); }
    }

    public static readonly DependencyProperty AvailableCautionsProperty = DependencyProperty.Register("AvailableCautions", typeof(ObservableCollection<CautionVM>), typeof(CautionsVM));
    public ObservableCollection<CautionVM> AvailableCautions
    {
      get { return (ObservableCollection<CautionVM>)this.GetValue(AvailableCautionsProperty); }
      set { this.SetValue(AvailableCautionsProperty, value); }
    }

    /// <summary>
    /// Any change of text sets RequiresSave on the owner, including the first non-empty comment the
    /// constructor assigns. Assigning the default empty string again raises no callback, so it
    /// flags nothing.
    /// </summary>
    public static readonly DependencyProperty CautionCommentProperty = DependencyProperty.Register("CautionComment", typeof(string), typeof(CautionsVM), new PropertyMetadata("", new PropertyChangedCallback((s, e) =>
    {
      var vm = (CautionsVM)s;
      if(vm != null)
      {
        vm._callDetailsVM.RequiresSave = true;
      }
    })));
    public string CautionComment
    {
      get { return (string)this.GetValue(CautionCommentProperty); }
      set { this.SetValue(CautionCommentProperty, value); }
    }

    CallDetailsVM _callDetailsVM;
    LineModel _lineModel;

    public CautionsVM()
    {
    }

    public CautionsVM(CautionVM caution, string cautionComment, LineModel lineModel, CallDetailsVM callDetailsVM)
    {
      // Assigned first because the Caution and CautionComment callbacks below read this field.
      this._callDetailsVM = callDetailsVM;
      // The picker is still closed by default at this point, so this assignment does not flag a
      // save.
      this.Caution = caution;
      this.CautionComment = cautionComment;
      this._lineModel = lineModel;

      // Running the command toggles the picker open or closed. The second delegate returns true
      // when no line model was given; otherwise it returns true only when the model's State
      // differs from the enum's default value.
      CautionPickerCommand = new MvvmCommand(parameter =>
      {
        ShowCautionPicker = !ShowCautionPicker;
      }, parameter2 =>
      {
        bool ret = true;
        if(_lineModel != null)
        {
          ret = _lineModel.State != default(LineModelState);
        }
        return ret;
      });

      // Offers levels 0 to 4 as five new instances, one per level.
      AvailableCautions = new ObservableCollection<CautionVM>();
      AvailableCautions.Add(new CautionVM(0));
      AvailableCautions.Add(new CautionVM(1));
      AvailableCautions.Add(new CautionVM(2));
      AvailableCautions.Add(new CautionVM(3));
      AvailableCautions.Add(new CautionVM(4));
    }
  }

  public class CautionVM : ViewModelBase
  {
    public static readonly DependencyProperty CautionLevelProperty = DependencyProperty.Register("CautionLevel", typeof(int), typeof(CautionVM), new PropertyMetadata(0));
    public int CautionLevel
    {
      get { return (int)this.GetValue(CautionLevelProperty); }
      set { this.SetValue(CautionLevelProperty, value); }
    }



    public CautionVM()
    {
    }

    public CautionVM(int cautionLevel)
    {
      this.CautionLevel = cautionLevel;
    }
  }

  public class CloudRequiredVM : ViewModelBase
  {
    public CloudRequiredVM() 
    {
    }
  }
}
