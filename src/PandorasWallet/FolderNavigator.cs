/*
 * Breadcrumb bar that shows a backslash-separated folder path as a row of text blocks, one per
 * fragment, with an arrow connector between neighbours. SetPath reuses the blocks already shown:
 * it drops those beyond the new depth, rewrites the rest, then appends any missing ones. Children
 * alternate fragment, connector, fragment, so fragments sit at even indices. Tapping a fragment
 * raises FragmentNavigating with the path up to and including that fragment.
 */
using System;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Ink;
using System.Windows.Input;
using System.Windows.Media;
using System.Windows.Media.Animation;
using PandorasWallet.Resources;

namespace PandorasWallet
{
    public class FolderNavigator : StackPanel
    {
        public event EventHandler<FragmentNavigatingEventArgs> FragmentNavigating;

        public FolderNavigator()
            : base()
        {
            base.Orientation = Orientation.Horizontal;
        }

        public void SetPath(string path)
        {
            // divide the full path into fragments
            string[] fragments = TrimEnd(path.Split('\\'));
            // remove fragments from previous folder, if any
            TrimControls(fragments.Length);

            // update path fragments and get the number of existing fragments
            int fragmentsCount = UpdateExistingFragments(fragments);

            // if needed, add fragments corresponding to new folders
            AddRemainingFragments(fragments, fragmentsCount);
        }

        private string[] TrimEnd(string[] pathFragments)
        {
            if (string.IsNullOrEmpty(pathFragments[pathFragments.Length - 1]))
            {
                string[] fragments = new string[pathFragments.Length - 1];
                Array.Copy(pathFragments, fragments, pathFragments.Length - 1);
                return fragments;
            }
            return pathFragments;
        }

        private int UpdateExistingFragments(string[] pathFragments)
        {
            int fragments = 0;
            // Steps by two to skip connectors; only fragments left after TrimControls are visited,
            // so controlIndex / 2 stays within the new path.
            for (int controlIndex = 0; controlIndex < base.Children.Count; controlIndex += 2)
            {
                TextBlock fragment = base.Children[controlIndex] as TextBlock;
                // Resets the accent colour given to a tapped fragment in
                // Fragment_MouseLeftButtonUp.
                fragment.Foreground = Application.Current.Resources["PhoneForegroundBrush"] as Brush;
                fragment.Text = controlIndex == 0 ? AppResources.Root :
                    pathFragments[controlIndex / 2];
                // The tag holds the path up to this fragment, e.g. "\\Bank" for the second
                // fragment of the example above; the root's tag is the empty string.
                fragment.Tag = string.Join("\\", pathFragments, 0, controlIndex / 2 + 1);
                fragments++;
            }
            return fragments;
        }

        private void AddRemainingFragments(string[] pathFragments, int startingFragment)
        {
            for (int fragmentIndex = startingFragment; fragmentIndex < pathFragments.Length; fragmentIndex++)
            {
                // Every fragment except the root gets a connector before it, which keeps the
                // alternating layout.
                if (fragmentIndex > 0)
                    base.Children.Add(new TextBlock() { Text = " -> ", Foreground = Application.Current.Resources["PhoneAccentBrush"] as Brush });
                TextBlock fragment = new TextBlock()
                {
                    Text = (fragmentIndex == 0 ? AppResources.Root : pathFragments[fragmentIndex]),
                    Tag = string.Join("\\", pathFragments, 0, fragmentIndex + 1),
                };
                base.Children.Add(fragment);
                fragment.MouseLeftButtonUp += new MouseButtonEventHandler(Fragment_MouseLeftButtonUp);
            }
        }

        private void Fragment_MouseLeftButtonUp(object sender, MouseButtonEventArgs e)
        {
            TextBlock fragment = sender as TextBlock;
            fragment.Foreground = Application.Current.Resources["PhoneAccentBrush"] as Brush;
            // The tapped fragment stays in the accent colour until the next SetPath resets it.
            FragmentNavigating(this, new FragmentNavigatingEventArgs(fragment.Tag.ToString()));
        }

        private int GetConnectorsCount()
        {
            // With five children (three fragments, two connectors) this gives floor(2.5) = 2.
            return (int)Math.Floor(base.Children.Count / 2.0);
        }

        private int GetFragmentsCount()
        {
            return base.Children.Count - GetConnectorsCount();
        }

        private void TrimControls(int length)
        {
            int fragments = GetFragmentsCount();

            // Each pass removes the last fragment and the connector before it, so the row still
            // ends with a fragment.
            while (fragments-- > length)
            {
                // remove the control corresponding to the preceding path fragment
                base.Children[base.Children.Count - 1].MouseLeftButtonUp -= Fragment_MouseLeftButtonUp;
                base.Children.RemoveAt(base.Children.Count - 1);

                // as well as the connector
                base.Children.RemoveAt(base.Children.Count - 1);
            }
        }

        public class FragmentNavigatingEventArgs : EventArgs
        {
            private string _fragmentPath;

            public FragmentNavigatingEventArgs(string fragmentPath)
            {
                // A null or empty path, such as the root fragment's tag, is reported as "\\".
                _fragmentPath = string.IsNullOrEmpty(fragmentPath) ? "\\" : fragmentPath;
            }

            public string FragmentPath
            {
                get { return _fragmentPath; }
            }
        }
    }
}
