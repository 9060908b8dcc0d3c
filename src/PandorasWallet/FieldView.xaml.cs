/*
 * Shows one field of a secure item, bound through DataContext to a SecureItem.Field. On Loaded, a
 * secure field's text is masked and a drag area is shown. Dragging the lock icon sideways turns
 * the control on a PlaneProjection, and past 88 degrees the real value replaces the mask. The
 * field's value also picks at most one quick action (mail, web or call), whose icon starts a phone
 * task when tapped. In the light theme the icons are recoloured. While _currentStoryBoard is set,
 * drags are ignored; two of the completion handlers clear it.
 */
using System;
using System.Windows.Input;
using System.Windows.Media;
using System.Windows.Media.Animation;
using System.Windows.Media.Imaging;
namespace PandorasWallet
{
    using System.Windows.Controls;
    using Microsoft.Phone.Controls;
    using Microsoft.Phone.Shell;

    using System.Windows;
    using System.Windows.Ink;
    using Microsoft.Phone.Tasks;
    using PandorasWallet.Security;
using PandorasWallet.Resources;

    public partial class FieldView : UserControl
    {
        /// <summary>
        /// Non-null while a flip animation runs. Both manipulation handlers return early in that
        /// case, so a drag cannot fight the animation.
        /// </summary>
        private Storyboard _currentStoryBoard;
        /// <summary>
        /// Holds the last launched phone task, so it is referenced by the control after Show
        /// returns.
        /// </summary>
        private object _currentTask;

        /// <summary>
        /// Shared by every FieldView. With CreateOptions None the image is not created lazily, so
        /// its pixels exist when a WriteableBitmap copies it.
        /// </summary>
        private static BitmapImage closedLock = new BitmapImage(new Uri("images/lock.png", UriKind.Relative)) {CreateOptions = BitmapCreateOptions.None};
        private static BitmapImage mail = new BitmapImage(new Uri("images/mail.png", UriKind.Relative)) {CreateOptions = BitmapCreateOptions.None};
        private static BitmapImage ie = new BitmapImage(new Uri("images/ie.png", UriKind.Relative)) {CreateOptions = BitmapCreateOptions.None};
        private static BitmapImage phone = new BitmapImage(new Uri("images/phone.png", UriKind.Relative)) {CreateOptions = BitmapCreateOptions.None};

        public FieldView()
        {
            InitializeComponent();
        }

        private void UserControl_Loaded(object sender, RoutedEventArgs e)
        {
            // DataContext must already be a SecureItem.Field here, or the cast throws. Only secure
            // fields get the mask and the draggable area.
            if (((SecureItem.Field) DataContext).IsSecure)
            {
                FieldValue.Text = "*******";
                DragTriggerArea.Visibility = Visibility.Visible;
            }
            else
            {
                DragTriggerArea.Visibility = Visibility.Collapsed;
            }
            FieldValue.Visibility = Visibility.Visible;

            if ((Visibility) Application.Current.Resources["PhoneLightThemeVisibility"] == Visibility.Visible)
            {
                // The lock image is copied into a WriteableBitmap before it is recoloured, and the
                // copy becomes the Source.
                WriteableBitmap lockIcon = new WriteableBitmap((BitmapSource) LockedIcon.Source);
                LockedIcon.Source = lockIcon;
                EvdaLor.ThemeHelper.ColorizeAsContrast(lockIcon);
            }

            SetQuickAction();
        }

        // Quick actions
        private void SetQuickAction()
        {
            // Receives the parsed number only so TryParse can be called; the number is not used.
            long ignore;
            SecureItem.Field field = (SecureItem.Field) DataContext;
            BitmapImage actionIcon = null;
            MouseButtonEventHandler handler = null;

            // If E-Mail address
            if (field.Value.Contains("@") && field.Value.Contains(".") )
            {
                handler = QuickActionMail_Click;
                actionIcon = mail;
            }
            // or Website
            else if ((field.Value.StartsWith("http://") || field.Value.StartsWith("https://") || field.Value.StartsWith("ftp://") || field.Value.StartsWith("www.")) && field.Value.Contains("."))
            {
                handler = QuickActionWeb_Click;
                actionIcon = ie;
            }
            // or Phone
            else if (field.Value.StartsWith("+") && long.TryParse(field.Value.Substring(1), out ignore))
            {
                // The text after "+" must parse as a long. "+15551234" passes, while "+1 555 1234"
                // and a bare "+" (empty rest) fail, so they get no action.
                handler = QuickActionCall_Click;
                actionIcon = phone;
            }

            // When no rule matched, the action image is hidden and no handler is attached.
            if (actionIcon == null)
            {
                QuickAction.Visibility = Visibility.Collapsed;
            }
            else
            {
                // The shared static image is copied first, so recolouring one control's icon
                // leaves the others unchanged.
                WriteableBitmap icon = new WriteableBitmap(actionIcon);
                QuickAction.Source = icon;
                // Loaded fires again when the view is reloaded, so the handler is taken off before
                // it is added: one tap runs the action once.
                QuickAction.MouseLeftButtonUp -= handler;
                QuickAction.MouseLeftButtonUp += handler;

                if ((Visibility)Application.Current.Resources["PhoneLightThemeVisibility"] == Visibility.Visible)
                {
                    EvdaLor.ThemeHelper.ColorizeAsContrast(icon);
                }
            }
        }

        private void QuickActionCall_Click(object sender, EventArgs e)
        {
            PhoneCallTask call = new PhoneCallTask();
            _currentTask = call;
            // The display name is taken from the DataContext of the parent StackPanel, which must
            // be the owning SecureItem.
            call.DisplayName = ((SecureItem) ((StackPanel) Parent).DataContext).Name;
            call.PhoneNumber = ((SecureItem.Field) DataContext).Value;
            call.Show();
        }

        private void QuickActionMail_Click(object sender, EventArgs e)
        {
            EmailComposeTask mail = new EmailComposeTask();
            _currentTask = mail;
            mail.To = ((SecureItem.Field)DataContext).Value;
            mail.Show();
        }

        private void QuickActionWeb_Click(object sender, EventArgs e)
        {
            WebBrowserTask web = new WebBrowserTask();
            _currentTask = web;
            web.URL = ((SecureItem.Field)DataContext).Value;
            web.Show();
        }

        // Dragging

        private void LockedIcon_ManipulationDelta(object sender, ManipulationDeltaEventArgs e)
        {
            if (_currentStoryBoard != null)
                return;

            // The projection is created in ManipulationStarted. If it was not, for example because
            // an animation was running then, the drag does nothing.
            if (!(Projection is PlaneProjection))
                return;

            PlaneProjection projection = Projection as PlaneProjection;
            // Dragging left turns the control, at half a degree per pixel. A drag of -200 px gives
            // 100 degrees and shows the value. A drag to the right gives a negative angle, which
            // is clamped to 0.
            double newAngle = -e.CumulativeManipulation.Translation.X * .5;

            if (newAngle > 180)
                newAngle = 180;
            else if (newAngle < 0)
                newAngle = 0;

            projection.RotationY = newAngle;

            // 88 is just short of edge-on (90). Every delta re-checks the angle, so dragging back
            // under it hides the value again.
            if (projection.RotationY > 88)
            {
                ShowHiddenValue();
            }
            else
            {
                HideHiddenValue();
            }
        }

        /// <summary>
        /// Restores the masked state: the mask text shows and the drag area is fully opaque.
        /// </summary>
        private void HideHiddenValue()
        {
            FieldValue.Visibility = Visibility.Visible;
            HiddenValue.Visibility = Visibility.Collapsed;
            DragTriggerArea.Opacity = 1;
        }

        /// <summary>
        /// FieldValue is collapsed and the drag area turned transparent while HiddenValue shows.
        /// </summary>
        private void ShowHiddenValue()
        {
            FieldValue.Visibility = Visibility.Collapsed;
            HiddenValue.Visibility = Visibility.Visible;
            DragTriggerArea.Opacity = 0;
        }

        private void LockedIcon_ManipulationStarted(object sender, ManipulationStartedEventArgs e)
        {
            if (_currentStoryBoard != null) return;

            // Each gesture starts from a fresh projection at rotation 0. The angle in
            // ManipulationDelta is cumulative from this start.
            Projection = new PlaneProjection();
        }

        /// <summary>
        /// Unhooks itself so a reused storyboard does not call it twice. Stop drops the animated
        /// values, clearing _currentStoryBoard lets drags resume, and the value is masked again.
        /// </summary>
        private void BwdSmartFlip_Completed(object sender, EventArgs e)
        {
            var story = sender as Storyboard;
            story.Completed -= BwdSmartFlip_Completed;
            story.Stop();
            _currentStoryBoard = null;
            HideHiddenValue();
        }

        private void LockedIcon_MouseLeftButtonUp(object sender, MouseButtonEventArgs e)
        {
        }

        private void FwdFlip_Completed(object sender, EventArgs e)
        {
            (sender as Storyboard).Completed -= FwdFlip_Completed;
        }

        /// <summary>
        /// Expects _currentStoryBoard to be set while this storyboard runs. It stops that
        /// storyboard and removes the projection, so the control is drawn flat again.
        /// </summary>
        private void BwdFlip_Completed(object sender, EventArgs e)
        {
            (sender as Storyboard).Completed -= BwdFlip_Completed;
            _currentStoryBoard.Stop();
            _currentStoryBoard = null;
            Projection = null;
        }
    }
}
