/*
 * Turns one CallLogModel into dependency properties for display, copying the values once in the
 * constructor. Caller name falls back to the number, the start time is formatted in 12 or 24 hour
 * form, null disposition and caution values become 0, and the recording flag comes from the
 * recording count. The model stays in Model so the owning list can search and match on its fields,
 * and the constructor subscribes _model_DataChanged to the model's DataChanged event.
 */
using System;
using System.Collections.Generic;
using System.Windows;
using Core.Model;
using Core;

namespace Interface.ViewModel
{
    public partial class CallLogVM : ViewModelBase
    {
        #region Properties

        public static readonly DependencyProperty DirectionProperty =
            DependencyProperty.Register("Direction", typeof(string), typeof(CallLogVM),
                                new PropertyMetadata("")
                    );

        public string Direction
        {
            get { return (string)GetValue(DirectionProperty); }
            set { SetValue(DirectionProperty, value); }
        }

        public static readonly DependencyProperty CallerNameProperty =
            DependencyProperty.Register("CallerName", typeof(string), typeof(CallLogVM),
                                new PropertyMetadata("")
                    );
       
        public string CallerName
        {
            get { return (string)GetValue(CallerNameProperty); }
            set { SetValue(CallerNameProperty, value); }
        }

        public static readonly DependencyProperty CommentProperty =
            DependencyProperty.Register("Comment", typeof(string), typeof(CallLogVM),
                                new PropertyMetadata("")
                    );


        public string Comment
        {
            get { return (string)GetValue(CommentProperty); }
            set { SetValue(CommentProperty, value); }
        }

        /// <summary>
        /// The owning list sorts its view by this property's name in descending order, so renaming
        /// it changes the sort.
        /// </summary>
        public static readonly DependencyProperty StartTimeProperty =
            DependencyProperty.Register("StartTime", typeof(DateTime), typeof(CallLogVM)
                    );

        public DateTime StartTime
        {
            get { return (DateTime)GetValue(StartTimeProperty); }
            set { SetValue(StartTimeProperty, value); }
        }

        /// <summary>
        /// Computed once in the constructor from StartTime and the 24-hour flag; changing StartTime
        /// later does not update it.
        /// </summary>
        public static readonly DependencyProperty StartTimeStringProperty =
                DependencyProperty.Register("StartTimeString", typeof(string), typeof(CallLogVM),
                                new PropertyMetadata("")
                    );

        public string StartTimeString
        {
            get { return (string)GetValue(StartTimeStringProperty); }
            set { SetValue(StartTimeStringProperty, value); }
        }

        public static readonly DependencyProperty LocationProperty =
                DependencyProperty.Register("Location", typeof(string), typeof(CallLogVM),
                                new PropertyMetadata("")
                    );

        public string Location
        {
            get { return (string)GetValue(LocationProperty); }
            set { SetValue(LocationProperty, value); }
        }

        public static readonly DependencyProperty AnsweredProperty =
                DependencyProperty.Register("Answered", typeof(bool), typeof(CallLogVM),
                                new PropertyMetadata(false)
                    );

        public bool Answered
        {
            get { return (bool)GetValue(AnsweredProperty); }
            set { SetValue(AnsweredProperty, value); }
        }

        public static readonly DependencyProperty OnAirProperty =
                DependencyProperty.Register("OnAir", typeof(bool), typeof(CallLogVM),
                                new PropertyMetadata(false)
                    );

        public bool OnAir
        {
            get { return (bool)GetValue(OnAirProperty); }
            set { SetValue(OnAirProperty, value); }
        }

        /// <summary>
        /// 0 when the model's DispositionID is null.
        /// </summary>
        public static readonly DependencyProperty DispositionIDProperty =
                DependencyProperty.Register("DispositionID", typeof(int), typeof(CallLogVM),
                                new PropertyMetadata(0)
                    );

        public int DispositionID
        {
            get { return (int)GetValue(DispositionIDProperty); }
            set { SetValue(DispositionIDProperty, value); }
        }

        /// <summary>
        /// 0 when the model's CautionLevel is null.
        /// </summary>
        public static readonly DependencyProperty CautionLevelProperty =
                DependencyProperty.Register("CautionLevel", typeof(int), typeof(CallLogVM),
                            new PropertyMetadata(0)
                );

        public int CautionLevel
        {
            get { return (int)GetValue(CautionLevelProperty); }
            set { SetValue(CautionLevelProperty, value); }
        }

        public static readonly DependencyProperty HasRecordingProperty =
                DependencyProperty.Register("HasRecording", typeof(bool), typeof(CallLogVM),
                            new PropertyMetadata(false)
                );

        public bool HasRecording
        {
            get { return (bool)GetValue(HasRecordingProperty); }
            set { SetValue(HasRecordingProperty, value); }
        }

        #endregion

        /// <summary>
        /// Chooses the StartTimeString format and is fixed for the lifetime of this object.
        /// </summary>
        private bool _twentyFourHourMode;

         /// <summary>
         /// The list's search filter reads Name, Comment, Number and Location here, and Update
         /// matches on PhoneCallRecordID. The parameterless constructor leaves it null.
         /// </summary>
         public CallLogModel Model;

        /// <summary>
        /// Leaves Model null and uses the current time as StartTime. No event subscription is made.
        /// </summary>
        public CallLogVM()
        {
            Name = "";
            CallerName = "";
            StartTime = DateTime.Now;
        }

         #region constructor
        public CallLogVM(CallLogModel model, bool twentyFourHourMode)
        {
            Model = model;
            _twentyFourHourMode = twentyFourHourMode;

            // An empty name shows the number instead: Name "" with Number "0123" gives CallerName
            // "0123".
            CallerName = model.Name.Length > 0 ? model.Name : model.Number;
            Comment = model.Comment;
            StartTime = model.StartTime;

            string ampm = StartTime.Hour >= 12 ? "PM" : "AM";

            // "hh" is the 12-hour clock with a leading zero, and the suffix comes from the 24-hour
            // Hour value. 14:05 becomes "02:05 PM", 00:30 becomes "12:30 AM", and 24-hour mode
            // gives "14:05".
            StartTimeString = _twentyFourHourMode ? StartTime.ToString("HH:mm") : StartTime.ToString("hh:mm") + " " + ampm;
            // The model keeps a reference to this view model through the event for as long as the
            // model lives.
            Model.DataChanged += new EventHandler(_model_DataChanged);

            Location = model.Location;
            Direction = model.Direction.ToString();
            Answered = model.Answered;
            OnAir = model.OnAir;

            DispositionID = model.DispositionID.GetValueOrDefault(0);
            CautionLevel = model.CautionLevel.GetValueOrDefault(0);

            // True as soon as the model lists at least one recording.
            HasRecording = model.Recordings.Count > 0;
        }
        #endregion 
    }
}
