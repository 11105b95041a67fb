/*
 * Drives a time picker that edits a single DateTime and writes it back to a property on another
 * view model. Every change to SelectedTime recomputes the hour text and the AM/PM label. The
 * commands jump to today, tomorrow or now, or shift the time by a parsed offset without changing
 * the date. SetTime then copies the result, by reflection, into the owner's property named by
 * TargetField. The Today and Tomorrow toggles are recalculated when the view loads and after each
 * jump command.
 */
#region Assemblies

using System;
using System.Windows;

#endregion

namespace Interface.ViewModel
{
	public class TimePickerVM : ViewModelBase
	{
		#region PROPERTIES
		public static readonly DependencyProperty SetTimeCommandProperty = DependencyProperty.Register("SetTimeCommand", typeof(MvvmCommand), typeof(TimePickerVM));
		public MvvmCommand SetTimeCommand { get => (MvvmCommand)GetValue(SetTimeCommandProperty); set => SetValue(SetTimeCommandProperty, value); }

		public static readonly DependencyProperty AlterTimeCommandProperty = DependencyProperty.Register("AlterTimeCommand", typeof(MvvmCommand), typeof(TimePickerVM));
		public MvvmCommand AlterTimeCommand { get => (MvvmCommand)GetValue(AlterTimeCommandProperty); set => SetValue(AlterTimeCommandProperty, value); }

		/// <summary>
		/// WPF evaluates the default DateTime.Now once, when the property is registered, and shares
		/// it across instances. The callback does not run for that default, so the hour text and
		/// AM/PM stay empty until SelectedTime is first set.
		/// </summary>
		public static readonly DependencyProperty SelectedTimeProperty = DependencyProperty.Register("SelectedTime", typeof(DateTime), typeof(TimePickerVM), new PropertyMetadata(DateTime.Now,
			(s, e) =>
			{
				if (!(s is TimePickerVM) || !(e.NewValue is System.DateTime))
					return;

				TimePickerVM vm = (TimePickerVM)s;
                DateTime newValue = (DateTime)e.NewValue;
                // Example: 13:05 gives "01" and "PM" in 12-hour mode, or "13" in 24-hour mode.
                vm.SelectedTimeHour = vm.TwentyFourHours ? vm.SelectedTime.ToString("HH") : vm.SelectedTime.ToString("hh");
                vm.AmPmDesination = vm.SelectedTime.Hour >= 12 ? "PM" : "AM";
            }));
		public DateTime SelectedTime { get => (DateTime)GetValue(SelectedTimeProperty); set => SetValue(SelectedTimeProperty, value); }

		/// <summary>
		/// This command writes the time back to the owner. SetTimeCommand, further up, changes the
		/// picker's own time.
		/// </summary>
		public static readonly DependencyProperty SetTimeProperty = DependencyProperty.Register("SetTime", typeof(MvvmCommand), typeof(TimePickerVM));
		public MvvmCommand SetTime { get => (MvvmCommand)GetValue(SetTimeProperty); set => SetValue(SetTimeProperty, value); }

		public static readonly DependencyProperty OwnerProperty = DependencyProperty.Register("Owner", typeof(ViewModelBase), typeof(TimePickerVM), new PropertyMetadata(null));
		public ViewModelBase Owner { get => (ViewModelBase)GetValue(OwnerProperty); set => SetValue(OwnerProperty, value); }

		public static readonly DependencyProperty TodayToggleOnProperty = DependencyProperty.Register("TodayToggleOn", typeof(bool), typeof(TimePickerVM), new PropertyMetadata(true));
		public bool TodayToggleOn { get => (bool)GetValue(TodayToggleOnProperty); set => SetValue(TodayToggleOnProperty, value); }

		public static readonly DependencyProperty TomorrowToggleOnProperty = DependencyProperty.Register("TomorrowToggleOn", typeof(bool), typeof(TimePickerVM), new PropertyMetadata(true));
		public bool TomorrowToggleOn { get => (bool)GetValue(TomorrowToggleOnProperty); set => SetValue(TomorrowToggleOnProperty, value); }

		public static readonly DependencyProperty TimeOnlyProperty = DependencyProperty.Register("TimeOnly", typeof(bool), typeof(TimePickerVM), new PropertyMetadata(false));
		public bool TimeOnly { get => (bool)GetValue(TimeOnlyProperty); set => SetValue(TimeOnlyProperty, value); }

		public static readonly DependencyProperty TargetFieldProperty = DependencyProperty.Register("TargetField", typeof(string), typeof(TimePickerVM), new PropertyMetadata(null));
		public string TargetField { get => (string)GetValue(TargetFieldProperty); set => SetValue(TargetFieldProperty, value); }

		public static readonly DependencyProperty SelectedTimeHourProperty = DependencyProperty.Register("SelectedTimeHour", typeof(string), typeof(TimePickerVM), new PropertyMetadata(""));
		public string SelectedTimeHour { get => (string)GetValue(SelectedTimeHourProperty); set => SetValue(SelectedTimeHourProperty, value); }

		/// <summary>
		/// Has no change callback, so the hour text follows a change here only the next time
		/// SelectedTime is set.
		/// </summary>
		public static readonly DependencyProperty TwentyFourHoursProperty = DependencyProperty.Register("TwentyFourHours", typeof(bool), typeof(TimePickerVM), new PropertyMetadata(false));
		public bool TwentyFourHours { get => (bool)GetValue(TwentyFourHoursProperty); set => SetValue(TwentyFourHoursProperty, value); }

		public static readonly DependencyProperty AmPmDesinationProperty = DependencyProperty.Register("AmPmDesination", typeof(string), typeof(TimePickerVM), new PropertyMetadata(""));
		public string AmPmDesination { get => (string)GetValue(AmPmDesinationProperty); set => SetValue(AmPmDesinationProperty, value); }

		#endregion

		#region CONSTRUCTORS
		public TimePickerVM() : base()
		{
			CreateCommands();
		}
		#endregion

		#region EVENT HANDLERS
		public override void OnLoaded(object sender, RoutedEventArgs e)
		{
			base.OnLoaded(sender, e);
			// The toggles are both true by default; this sets them from the current SelectedTime
			// once the view loads.
			SetToggles();
		}
		#endregion

		#region METHODS
		private void CreateCommands()
		{
			// The picked time is written to the owner's property that TargetField names.
			SetTime = new MvvmCommand((object p) =>
			{
				// Owner and TargetField must both be set, and TargetField must name a public
				// settable property on the owner's runtime type that accepts a DateTime. Otherwise
				// the reflection call throws.
				Owner.GetType().GetProperty(TargetField).SetValue(Owner, SelectedTime);
			});

			AlterTimeCommand = new MvvmCommand((object para) =>
			{
				if (!(para is string))
					return;

				// The parameter uses TimeSpan text such as "00:15" or "-01:00"; text that is not
				// in that format makes Parse throw.
				TimeSpan ts = TimeSpan.Parse((string)para);
				int day = SelectedTime.Day;
				SelectedTime = SelectedTime.Add(ts);
				// Moving either way keeps the date. Example: "01:00" added to 23:30 gives 00:30 on
				// the next day, which is moved back to 00:30 on the original day. Each set also
				// re-runs the SelectedTime callback.
				if (SelectedTime.Day != day)
				{
					// Example: "-01:00" applied to 00:30 gives 23:30 on the previous day, and
					// adding one day brings it back to 23:30 on the original day.
					SelectedTime = SelectedTime.AddDays(ts < TimeSpan.Zero ? 1 : -1);
				}				
			});

			SetTimeCommand = new MvvmCommand((object para) =>
			{
				if (!(para is string))
					return;

				// Matching ignores case and surrounding spaces, so " Today " matches "today".
				var val = ((string)para).ToLower().Trim();

				switch (val)
				{
					case "today":
						SelectedTime = DateTime.Now;
						break;
					case "tomorrow":
						SelectedTime = DateTime.Now.AddDays(1);
						break;
					case "now":
						// Sets the current time minus one second.
						SelectedTime = DateTime.Now.AddSeconds(-1);
						break;
				}
				// Runs for every string, including ones that match no case, in which case only the
				// toggles are recalculated.
				SetToggles();
			});
		}

		private void SetToggles()
		{
			// Only the day of the month is compared with today. Tomorrow is simply the negation,
			// so exactly one toggle is on after this runs.
			TodayToggleOn = SelectedTime.Day == DateTime.Now.Day;
			TomorrowToggleOn = !TodayToggleOn;
		}
		#endregion
	}
}
