using System;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Threading;
using System.Windows.Forms;
using ClientExam;
using examdata.client.examProperties;

namespace examlib.UserControls
{
    public class CustomUserControl : UserControl
    {
        /// <summary>
        /// Display Controls will use the QuestionToDisplay to be able to show the Question
        /// </summary>
        protected Question _question;

        /// <summary>
        /// The Following fields are used to ensure that the user control does not become too big
        /// </summary>
        protected int MaxWidth,MaxHeight;
        
        /// <summary>
        /// The Parent of the Display Control
        /// Can be Used to Trigger Events to the QA Control
        /// </summary>
        protected QuestionAndAnswerControl parentCtrl;

        /// <summary>
        /// If the candidate has Already answered the question this will be true
        /// In this case, Displays which allow Answering are to be locked from answering further
        /// </summary>
        protected bool LockedNoMoreAnswers = false;

        protected double displayScale = 1d;

        public CustomUserControl()
        {
            InitializeComponent();
			this.DoubleBuffered = true;
			_ = this.Handle;
        }

        /// <summary>
        /// Overridden by derived controls to take the passed question for display
        /// </summary>
        virtual protected void setQuestionToDisplay(Question value)
        {
            //Nothing to do here
        }

        /// <summary>
        /// Get & Set the Question to Display
        /// </summary>
        public Question QuestionToDisplay
        {
            get
            {
                return _question;
            }
            set
            {
				if (value != null)
					setQuestionToDisplay(value);
            }
        }

        /// <summary>
        /// This will calculate the minimum size that the control must be, 
        /// Based on the Display Control and any Components of the Display Control
        /// This is used for later positioning and sizing of the Control in the main window
        /// </summary>
        public virtual void calcMinSize()
        {
            if (_question != null)
            {
                AnswerDetail answerDetail = _question.answerDetail;
                Size minSize = new Size(0, 0);

                if (answerDetail.getBackgroundImageID() != UInt32.MaxValue)
                {
                    Size sz = answerDetail.getBackgroundImage().Size;
                    
                    if (sz.Width > minSize.Width)
                        minSize = new Size(sz.Width, minSize.Height);
        
                    if(sz.Height > minSize.Height)
                        minSize = new Size(minSize.Width, sz.Height);
                }

                answerDetail.MinSize = minSize;
            }
        }

        public delegate void InvokeDelegate();

        /// <summary>
        /// An empty layout updater - to be overridden. 
        /// Called from Displaycontrol or from the the Updatelayout 
        /// method of the custom user control
        /// </summary>
        virtual protected void UpdateLayoutControl()
        {
        }

        public void UpdateLayout()
        {
            if (this.InvokeRequired)
            {
                this.BeginInvoke(new CustomUserControl.InvokeDelegate(UpdateLayout));
            }
            else
            {
                UpdateLayoutControl();
            }
        }

        virtual protected void DisplayControl()
        {
            //Overwritten by the control, this will display the display Control
        }

        /// <summary>
        /// The public Display - loads the background image on a worker thread, then displays the control
        /// </summary>
        public void Display()
        {
            if ((_question != null))
            {
                if (InvokeRequired)
                {
                    BeginInvoke(new CustomUserControl.InvokeDelegate(Display));
                }
                else
                {
                    System.Threading.ThreadPool.QueueUserWorkItem(new System.Threading.WaitCallback(getBackgroundImageThreaded), false);
                }
            }
        }

        public virtual void showPanelForBackground()
        {
            //dummy function
            //might be implemented if there is a background image
        }

        private void getBackgroundImageThreaded(Object obTaltetraLogo)
        {
            Image backImage = _question.answerDetail.getBackgroundImage();
            SetBackgroundAndDisplayControl(backImage);
        }

        private void SetBackgroundAndDisplayControl(Object oImage)
        {
            if (this.InvokeRequired)
            {
                this.BeginInvoke(new Action<Object>((obim) =>
                {
                    SetBackgroundAndDisplayControl(oImage);
                })
                    , new Object[] { oImage }
                );
                return;
            }

            if (IsDisposed == false)
            {
                MaxWidth = 0;
                MaxHeight = 0;
                Image backImage = (Image)oImage;
                if (backImage != null)
                {
                    BackgroundImage = backImage;
                    BackgroundImageLayout = ImageLayout.None;
                }
                else
                {
                    BackgroundImage = null;
                }
                this.DisplayControl();
            }
        }

        public event EventHandler LayoutAnswerControl;
        protected void OnLayoutAnswerControl(object obj, EventArgs args )
        {
            if (this.LayoutAnswerControl != null)
            {
                LayoutAnswerControl(obj, args);
            }
        }

        public void ShutDown()
        {
            ControlShutDown();
            this.Controls.Clear();
        }

        virtual protected void ControlShutDown()
        {

        }

        /// <summary>
        /// Base Lockdisplay for Marking, allow derived classes to 
        /// define what to do with a lock for marking
        /// </summary>
        /// <param name="lockDisplay"></param>
        virtual internal void lockDisplayforMarking(bool lockDisplay)
        {
            //Base Class has no need to override
        }
        virtual internal string HowToStr()
        {
            //Base Class has no need to override
            return "";
        }

        internal void setParent(QuestionAndAnswerControl qAControl)
        {
            parentCtrl = qAControl;
        }

        internal void LockAnswer()
        {
            LockedNoMoreAnswers = true;
        }

		internal virtual void OnScroll(object sender, ScrollEventArgs e)
		{
            
		}

		private void InitializeComponent()
        {
            this.SuspendLayout();
            // 
            // CustomUserControl
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None;
            this.Name = "CustomUserControl";
            this.Size = new System.Drawing.Size(232, 215);
            this.ResumeLayout(false);
        }

    }

}
