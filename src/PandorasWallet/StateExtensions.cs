using System;
using System.Collections.Generic;
using System.Linq;

using System.Windows.Controls;

namespace PandorasWallet
{
	/// <summary>
	/// Keys are the control's Name plus a suffix, so two controls saved into one dictionary must
	/// have distinct names or the later write replaces the earlier one.
	/// </summary>
	public static class StateExtensions
	{
		/// <summary>
		/// Preserves the properties of a TextBox in a state dictionary.
		/// </summary>
		/// <param name="state">The dictionary to store the properties in.</param>
		/// <param name="control">The TextBox.</param>
		public static void PreserveState(this IDictionary<string, object> state, TextBox control)
		{
			state[control.Name + "_Text"] = control.Text;
			state[control.Name + "_SelectionStart"] = control.SelectionStart;
			state[control.Name + "_SelectionLength"] = control.SelectionLength;
		}

		/// <summary>
		/// Preserves the properties of a ScrollViewer in a state dictionary.
		/// </summary>
		/// <param name="state">The dictionary to store the properties in.</param>
		/// <param name="control">The ScrollViewer.</param>
		public static void PreserveState(this IDictionary<string, object> state, ScrollViewer control)
		{
			state[control.Name + "_VerticalOffset"] = control.VerticalOffset;
		}

		/// <summary>
		/// Restores the properties of a TextBox from a state dictionary.
		/// </summary>
		/// <param name="state">The dictionary to retrieve the properties from.</param>
		/// <param name="control">The TextBox.</param>
		public static void RestoreState(this IDictionary<string, object> state, TextBox control)
		{
			control.Text = state.TryGetValue<string>(control.Name + "_Text", null);
			// SelectionStart is applied after Text, since the selection is bounded by the text
			// length and would be clamped against the old text otherwise.
			control.SelectionStart = state.TryGetValue(control.Name + "_SelectionStart", 0);
			control.SelectionLength = state.TryGetValue(control.Name + "_SelectionLength", 0);
		}

		/// <summary>
		/// Restores the properties of a ScrollViewer from a state dictionary.
		/// </summary>
		/// <param name="state">The dictionary to retrieve the properties from.</param>
		/// <param name="control">The ScrollViewer.</param>
		public static void RestoreState(this IDictionary<string, object> state, ScrollViewer control)
		{
			// The offset is restored later through the dispatcher, because scrolling at once may
			// act before layout has run and be lost; a zero offset needs no scroll.
			double offset = state.TryGetValue(control.Name + "_VerticalOffset", 0d);
			if (offset > 0)
				control.Dispatcher.BeginInvoke(new Action(() => control.ScrollToVerticalOffset(offset)));
		}

		/// <summary>
		/// Tries to get the value of a key in a IDictionary&lt;string, T&gt;, falling back to the specified default if the key doesn't exist or the value is null.
		/// </summary>
		/// <typeparam name="T">The type of the dictionary value.</typeparam>
		/// <param name="state">The dictionary.</param>
		/// <param name="name">The key.</param>
		/// <param name="defaultValue">The value to return if the key has a null value or doesn't exist.</param>
		/// <returns>The value or the default value in the above situation.</returns>
		public static T TryGetValue<T>(this IDictionary<string, T> state, string name, T defaultValue)
		{
			// A key present with a null value yields the default, the same as a missing key.
			return state.ContainsKey(name) && state[name] != null ? state[name] : defaultValue;
		}

		/// <summary>
		/// Tries to get the value of a key in a IDictionary&lt;string, object&gt;, falling back to the specified default if the key doesn't exist or the value is null.
		/// </summary>
		/// <typeparam name="T">The type of the dictionary value.</typeparam>
		/// <param name="state">The dictionary.</param>
		/// <param name="name">The key.</param>
		/// <param name="defaultValue">The value to return if the key has a null value or doesn't exist.</param>
		/// <returns>The value or the default value in the above situation.</returns>
		public static T TryGetValue<T>(this IDictionary<string, object> state, string name, T defaultValue)
		{
			// The value is cast unchecked, so a stored value of another type throws
			// InvalidCastException; a stored int read as double fails, for example.
			return state.ContainsKey(name) && state[name] != null ? (T)state[name] : defaultValue;
		}

		/// <summary>
		/// Tries to get the value of a key in a IDictionary&lt;char, char&gt;, falling back to the specified default if the key doesn't exist.
		/// </summary>
		/// <param name="dict">The dictionary.</param>
		/// <param name="name">The key.</param>
		/// <param name="defaultValue">The value to return if the key doesn't exist.</param>
		/// <returns>The value or the default value in the above situation.</returns>
		public static char TryGetValue(this IDictionary<char, char> dict, char name, char defaultValue)
		{
			// Unlike the other overloads there is no null check, since a char value can never be
			// null.
			return dict.ContainsKey(name) ? dict[name] : defaultValue;
		}
	}
}
