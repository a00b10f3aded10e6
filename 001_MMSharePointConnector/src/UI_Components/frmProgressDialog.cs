/*
 * Shows progress while an SPCommandQueue runs and then a summary of the outcome. Once the form is
 * shown it executes the queue on a thread-pool task and follows the queue's child-start,
 * child-finish and execution-finished events. These events can arrive off the UI thread, so every
 * control update checks InvokeRequired and marshals through Invoke or BeginInvoke. The progress
 * panel stays visible while work runs. When the queue finishes, or an exception occurs, the form
 * swaps to a summary panel that reports the successful items and tallies queue errors by code.
 * Whether the progress panel is visible also decides if a user close becomes a Stop request.
 */
using System;
using System.Drawing;
using System.Threading.Tasks;
using System.Windows.Forms;
using System.Text;
using MMSharePointConnector.Commands;

namespace MMSharePointConnector.UI_Components
{
    /// <summary>
    /// Dialog displaying the progress of sending map items to SharePoint
    /// </summary>
    public partial class frmProgressDialog : Form
    {
        /// <summary>
        /// Queue whose events drive the dialog; when it is null nothing is executed and no events
        /// are attached.
        /// </summary>
        private SPCommandQueue _commands;
        /// <summary>
        /// Counts only child commands that are SPItemUpdater instances reporting Success, so failed
        /// items never advance the bar.
        /// </summary>
        private int _commandCountCompleted = 0;
        /// <summary>
        /// A Windows Forms timer, so its Tick runs on the UI thread; it delays the success summary
        /// once.
        /// </summary>
        private System.Windows.Forms.Timer _uiDelayTimer = new System.Windows.Forms.Timer();

        internal frmProgressDialog(SPCommandQueue commands)
        {
            // Set before InitializeComponent, so the designer's controls are created under the
            // dialog font.
            Font = Utils.GetDefaultDialogFont();
            InitializeComponent();

            _commands = commands;

			if (_commands != null) {
				// These subscriptions are removed again in DisposeMembers.
				_commands.ChildCommandStarted += this.OnChildCommandStarted;
				_commands.ChildCommandFinished += this.OnChildCommandFinished;
				_commands.ExecutionFinished += this.OnCommandsExecutionFinished;
			}
		}

        private void OnChildCommandStarted(object Sender, SPCommand commandStarted)
        {
            string commandTopicTitle = "";

            // Items without a topic show an empty task name.
            if ((commandStarted as SPItemUpdater).ItemTopic != null) {
                commandTopicTitle = (commandStarted as SPItemUpdater).ItemTopic.Title.Text;
            }
            this.updateCurrentTaskName(commandTopicTitle);
        }

        private void OnChildCommandFinished(object Sender, SPCommand commandCompleted)
        {
            if (commandCompleted is SPItemUpdater && (commandCompleted as SPItemUpdater).Success) {
                this._commandCountCompleted++;
            }
            // The percentage is successes over every command in the queue; for example, 3
            // successes out of 4 commands gives 75.
            int totalCommandCount = this._commands?.CommandCount ?? 0;
            updateProgressBar(this._commandCountCompleted, totalCommandCount);
        }

        private void OnCommandsExecutionFinished(object sender)
        {
            // Declared first and assigned afterwards, so the lambda can refer to itself when it
            // unsubscribes.
            EventHandler onTimerTick = null;
            onTimerTick = (s, e) =>
            {
                if (s is System.Windows.Forms.Timer timer)
                {
                    // Stopping the timer and detaching the handler make the delayed summary fire
                    // only once per finish.
                    timer.Stop();
                    timer.Tick -= onTimerTick;
                    showSummary();
                }
            };

            Action finishDownload = () =>
            {
                var commandsSuccess = false;
                // A sender that is not an SPCommandQueue counts as unsuccessful and shows the
                // summary at once, without the delay.
                if (sender is SPCommandQueue commands)
                {
                    commandsSuccess = commands.Success;
                }

                if (commandsSuccess)
                {

                    // Delay so that graphics and controls are drawn before the results are displayed.
                    _uiDelayTimer.Tick += onTimerTick;
                    _uiDelayTimer.Interval = 750;
                    _uiDelayTimer.Start();
                }
                else
                {
                    showSummary();
                }
            };

            // Execute runs inside Task.Run, so this handler may be called off the UI thread;
            // BeginInvoke queues the work without blocking that thread.
            if (!InvokeRequired)
            {
                finishDownload();
            }
            else
            {
                BeginInvoke(finishDownload);
            }
        }

		private void OnFormProgressDialogLoad(object sender, EventArgs e)
        {
            this.loadResources();
            this.SuspendLayout();
            // The dialog starts in progress mode, and OnFormClosing checks this panel's
            // visibility.
            m_pnlProgress.Visible = true;
            m_pnlSummary.Visible = false;
            this.ResumeLayout();
		}

		private async void OnFormProgressDialogShown(object sender, EventArgs e)
        {
            if (this._commands != null) {
                // Starting from Shown lets the dialog paint before the work begins;
                // startSendingToSP catches its own exceptions.
                await this.startSendingToSP();
            }
        }

		private void OnBtnCloseClick(object sender, EventArgs e)
        {
            // Hides the form instead of closing it, so OnFormClosing and Dispose do not run here
            // and the event subscriptions remain.
            this.Hide();
		}

		private void OnBtnStopClick(object sender, EventArgs e)
        {
            try {
                // Unless Cancel throws, the dialog stays in progress mode; only ExecutionFinished
                // or an error switches it to the summary.
                this._commands.Cancel();
            }
            catch (Exception ex) {
                Logging.LogException(ex, "Error cancelling send to SharePoint action.");
                this.showSummary(ex);
            }
		}

		/// <summary>
		/// Handles the Form Closing event.  If this event is fired while we're still sending, 
		/// then cancel the close and run the user through the Stop logic instead.
		/// </summary>
		private void OnFormClosing(object sender, FormClosingEventArgs e)
        {
            // After the summary is shown the progress panel is hidden, so a user close goes ahead;
            // closes for other reasons are never intercepted.
            if (e.CloseReason == CloseReason.UserClosing && m_pnlProgress.Visible) {
                e.Cancel = true;
                OnBtnStopClick(sender, e);
            }
		}

		private async Task startSendingToSP()
        {
            try {
                this.updateProgressText(this._commands.CommandCount);
                // Execute runs on a thread-pool thread so the message loop keeps painting; the
                // await resumes on the UI thread, so the catch below runs there.
                await Task.Run(() => this._commands.Execute());
            }
            catch (Exception ex) {
                this.showSummary(ex);
            }
        }

		/// <summary>
		/// Loads the resources into the form's controls.
		/// </summary>
		private void loadResources()
        {
            this.Text = MMSharePointConnector.Properties.Resources.Dialog_SendProgress_Caption;
            this.m_btnStop.Text = MMSharePointConnector.Properties.Resources.Dialog_SendProgress_StopButton;
            this.m_btnClose.Text = MMSharePointConnector.Properties.Resources.Dialog_SendProgress_CloseButton;
            // Shows a count of zero when there is no queue.
            this.updateProgressText(this._commands?.CommandCount ?? 0);
            this.updateCurrentTaskName("");
		}

        /// <summary>
        /// Updates the progress text label.
        /// </summary>
        private void updateProgressText(int itemCount)
        {
            string progressText = string.Empty;
            // Zero uses the plural text with an empty argument and one uses the singular text; any
            // other count fills the plural text with the number, so 5 is passed as "5".
            if (itemCount == 0) {
                progressText = Utils.StringFormat(MMSharePointConnector.Properties.Resources.Dialog_SendProgress_ProgressText, "");
            }
            else if (itemCount == 1) {
                progressText = Utils.StringFormat(MMSharePointConnector.Properties.Resources.Dialog_SendProgress_ProgressTextSingular, "");
            }
            else {
                progressText = Utils.StringFormat(MMSharePointConnector.Properties.Resources.Dialog_SendProgress_ProgressText, itemCount.ToString());
            }

            // Invoke blocks the calling worker thread until the label has been set.
            if (!this.InvokeRequired) {
                m_lblProgressText.Text = progressText;
            }
            else {
                this.Invoke(new Action(() => m_lblProgressText.Text = progressText));
            }
        }

        private void updateCurrentTaskName(string taskName)
        {
            if (!this.InvokeRequired) {
                this.m_lblCurrentTaskName.Text = taskName;
            }
            else {
                this.Invoke(new Action(() => this.m_lblCurrentTaskName.Text = taskName));
            }
        }
        
        /// <summary>
        /// Updates the progress bar.
        /// </summary>
        private void updateProgressBar(int completedCount, int totalCount)
        {
            // totalCount must be above zero, because decimal.Divide throws on a zero divisor; for
            // example, 2 of 3 gives 0.6666…, which times 100 is 66.67 and Convert.ToInt16 rounds
            // to 67.
            decimal percentDecimal = decimal.Divide(Convert.ToDecimal(completedCount), Convert.ToDecimal(totalCount));

			short percent = Convert.ToInt16(Convert.ToInt16(percentDecimal * 100));
            if (!this.InvokeRequired) {
                // The bar keeps the designer's default range of 0 to 100.
                m_progressBar.Value = percent;
            }
            else {
                this.Invoke(new Action(() => m_progressBar.Value = percent));
            }
        }

        /// <summary>
        /// Displays the summary sceen with an error message.
        /// </summary>
        private void showSummary(Exception ex)
        {
            // Failures here are swallowed, because the parameterless overload falls back to this
            // method and no other handler would catch a second throw.
            try {
                Action finishProgress = () =>
                {
                    this.SuspendLayout();

                    this.m_pnlProgress.Visible = false;
                    this.m_pnlSummary.Visible = true;
                    m_btnClose.Focus();

                    // The headline carries the exception message, while m_lblErrSummary is left
                    // unchanged on this path.
                    this.m_lblSummaryText.Text = Utils.StringFormat(MMSharePointConnector.Properties.Resources.ErrMsg_SendingItemsToSharePoint, ex.Message);
                    this.ResumeLayout();
                };

                if (!this.InvokeRequired) {
                    finishProgress.Invoke();
                }
                else {
                    this.Invoke(finishProgress);
                }
            }
            catch {
                // don't hang if there's a problem here
            }
        }
        private void showSummary()
        {
			try {
                      
                bool noWriteAccess = false;
                int missingTitleCount = 0;
                int priorityOutOfRangeCount = 0;
				int resourcesNotSentCount = 0;
				int summaryCount = 0;

				// calculate number of items that errored out
				StringBuilder errStringBuilder = new StringBuilder();
				string priorityValue = ""; // there is only one priority out of range message for all commands.

				if (this._commands.Errors != null && this._commands.Errors.Count > 0) {
					// if command queue failed, then add
					foreach (CommandError error in this._commands.Errors.Items) {

						if (error.Error == CommandErrors.ErrorCode.BlankTitle) {
                            missingTitleCount++;
						}
						else if (error.Error == CommandErrors.ErrorCode.PriorityOutOfRange) {
							// Each out-of-range error overwrites this value, so the message shows
							// the first ErrorData item of the last such error.
							priorityValue = error.ErrorData[0].ToString();
                            priorityOutOfRangeCount++;
						}
						else if (error.Error == CommandErrors.ErrorCode.ResourceCantBeTranslated) {
							resourcesNotSentCount++;
						}
						else if (error.Error == CommandErrors.ErrorCode.InsufficientAccess) {
							// Insufficient access is a flag, so it is reported once however many
							// errors carry it.
							noWriteAccess = true;
						}
					}
				}

				// now build the summary string
				if (noWriteAccess) {
					errStringBuilder.Append(MMSharePointConnector.Properties.Resources.ErrMsg_NoListWriteAccess);
					summaryCount++;
				}
                if (missingTitleCount > 0) {
                    // A count of one picks the singular text; larger counts fill the plural
                    // template with the number.
                    if (missingTitleCount == 1) {
                        errStringBuilder.Append(MMSharePointConnector.Properties.Resources.ErrMsg_SendToSp_TitleBlankSingular);
                    } else {
                        errStringBuilder.Append(Utils.StringFormat(MMSharePointConnector.Properties.Resources.ErrMsg_SendToSp_TitleBlank, missingTitleCount.ToString()));
                    }
                    errStringBuilder.Append(Environment.NewLine.ToString());
                    errStringBuilder.Append(Environment.NewLine.ToString());
                    summaryCount++;
                }
                if (priorityOutOfRangeCount > 0)
                {
                    errStringBuilder.Append(Utils.StringFormat(MMSharePointConnector.Properties.Resources.ErrMsg_SendToSp_PriorityOutofRange, priorityValue));
                    errStringBuilder.Append(Environment.NewLine.ToString());
                    errStringBuilder.Append(Environment.NewLine.ToString());
                    summaryCount++;
                }
                if (resourcesNotSentCount > 0) {
					if (resourcesNotSentCount == 1) {
						errStringBuilder.Append(MMSharePointConnector.Properties.Resources.ErrMsg_SendToSp_ResourcesNotSentSingular);
					}
					else {
                        errStringBuilder.Append(Utils.StringFormat(MMSharePointConnector.Properties.Resources.ErrMsg_SendToSp_ResourcesNotSent, resourcesNotSentCount.ToString()));
					}
					errStringBuilder.Append(Environment.NewLine.ToString());
					errStringBuilder.Append(Environment.NewLine.ToString());
					summaryCount++;
				}

				// finally update summary labels
				Action finishProgress = () =>
				{
					this.SuspendLayout();
                    this.m_lblErrSummary.Text = errStringBuilder.ToString();
                    // An empty builder hides the error label entirely.
                    this.m_lblErrSummary.Visible = !string.IsNullOrEmpty(this.m_lblErrSummary.Text);

					int completedCount = this._commandCountCompleted;
					// Zero and counts of two or more use the plural template, and exactly one uses
					// the singular template.
					if (completedCount == 0 || completedCount > 1) {
						this.m_lblSummaryText.Text = Utils.StringFormat(MMSharePointConnector.Properties.Resources.MsgXTasksSentToSp, completedCount.ToString());
					}
					else {
						this.m_lblSummaryText.Text = Utils.StringFormat(MMSharePointConnector.Properties.Resources.Msg1TaskSentToSp, completedCount.ToString());
					}

					this.m_pnlProgress.Visible = false;
					this.m_pnlSummary.Visible = true;
					m_btnClose.Focus();
					this.ResumeLayout();
				};

				if (!this.InvokeRequired) {
					finishProgress.Invoke();
				}
				else {
					this.Invoke(finishProgress);
				}
			}
			catch (Exception ex) {
				// Any failure while tallying or updating falls back to the error-message summary.
				this.showSummary(ex);
			}
        }

        /// <summary>
        /// Disposes options created while the form was open.
        /// </summary>
        private void DisposeMembers()
        {
            // Stopping and disposing cancel any pending delayed summary; setting both fields to
            // null makes a second call do nothing.
            if (this._uiDelayTimer != null) {
                this._uiDelayTimer.Stop();
                this._uiDelayTimer.Dispose();
                this._uiDelayTimer = null;
            }

            if (this._commands != null) {
                // Detaching stops the queue from calling into this disposed form and from holding
                // a reference to it.
                this._commands.ExecutionFinished -= this.OnCommandsExecutionFinished;
                this._commands.ChildCommandFinished -= this.OnChildCommandFinished;
                this._commands.ChildCommandStarted -= this.OnChildCommandStarted;
                this._commands = null;
            }
		}

		protected override void Dispose(bool disposing)
		{
			// Managed members are released only on explicit disposal, never from a finalizer.
			if (disposing) {
				this.DisposeMembers();
				components?.Dispose();
			}

			base.Dispose(disposing);
		}
	}
}
