using System;
using System.Collections.Generic;
using System.Reflection;
using System.Windows.Forms;

namespace ObneVio.Tests
{
	/// <summary>
	/// Answers the modal windows (dialogs and message boxes) that the code under test opens, so no
	/// test stops on one. While it lives, the newest modal window that has no result yet gets the
	/// next answer: a DialogResult, or a Func&lt;Form, DialogResult&gt; that may fill the form first.
	/// A window whose close was cancelled, or that is shown again, gets the next answer again (Mono
	/// keeps a form's last DialogResult when it is shown again). With no answer left, Cancel.
	/// Shown records each window as it is answered: a message box by its text, a form by its type.
	/// </summary>
	internal sealed class Dialogs : IDisposable
	{
		public readonly List<string> Shown = new List<string>();
		private readonly Queue<object> m_answers;
		private readonly List<Form> m_answered = new List<Form>();
		private readonly Timer m_timer = new Timer();

		public Dialogs(params object[] answers)
		{
			m_answers = new Queue<object>(answers);
			m_timer.Interval = 50;
			m_timer.Tick += OnTick;
			m_timer.Start();
		}

		private void OnTick(object sender, EventArgs e)
		{
			Form top = null;
			foreach (Form f in FormsOf(Application.OpenForms))
			{
				if (f.Modal && f.Visible)
					top = f;
			}
			if (top == null || (m_answered.Contains(top) && top.DialogResult != DialogResult.None))
				return;
			if (!m_answered.Contains(top))
			{
				m_answered.Add(top);
				top.VisibleChanged += OnVisibleChanged;
			}
			FieldInfo text = top.GetType().GetField("msgbox_text", BindingFlags.NonPublic | BindingFlags.Instance);
			Shown.Add(text != null ? (string)text.GetValue(top) : top.GetType().Name);
			object answer = m_answers.Count > 0 ? m_answers.Dequeue() : DialogResult.Cancel;
			Func<Form, DialogResult> fill = answer as Func<Form, DialogResult>;
			top.DialogResult = fill != null ? fill(top) : (DialogResult)answer;
		}

		private void OnVisibleChanged(object sender, EventArgs e)
		{
			Form form = (Form)sender;
			if (!form.Visible)
			{
				m_answered.Remove(form);
				form.VisibleChanged -= OnVisibleChanged;
			}
		}

		private static IEnumerable<Form> FormsOf(FormCollection forms)
		{
			Form[] copy = new Form[forms.Count];
			for (int i = 0; i < copy.Length; i++)
				copy[i] = forms[i];
			return copy;
		}

		/// <summary>Sets the text of the named control anywhere on the form.</summary>
		public static void SetText(Form form, string strName, string strText)
		{
			form.Controls.Find(strName, true)[0].Text = strText;
		}

		/// <summary>Calls a method of any visibility on an object, or on a type when target is a Type.</summary>
		public static object Call(object target, string strMethod, params object[] args)
		{
			Type type = target as Type ?? target.GetType();
			BindingFlags flags = BindingFlags.Public | BindingFlags.NonPublic | BindingFlags.Instance | BindingFlags.Static;
			try
			{
				return type.GetMethod(strMethod, flags).Invoke(target is Type ? null : target, args);
			}
			catch (TargetInvocationException exc)
			{
				System.Runtime.ExceptionServices.ExceptionDispatchInfo.Capture(exc.InnerException).Throw();
				throw;
			}
		}

		/// <summary>Reads a field of any visibility.</summary>
		public static object Get(object target, string strField)
		{
			return target.GetType().GetField(strField, BindingFlags.Public | BindingFlags.NonPublic | BindingFlags.Instance).GetValue(target);
		}

		/// <summary>Writes a field of any visibility, of an object or, when target is a Type, a static one.</summary>
		public static void Set(object target, string strField, object value)
		{
			Type type = target as Type ?? target.GetType();
			type.GetField(strField, BindingFlags.Public | BindingFlags.NonPublic | BindingFlags.Instance | BindingFlags.Static).SetValue(target is Type ? null : target, value);
		}

		public void Dispose()
		{
			m_timer.Stop();
			m_timer.Dispose();
		}
	}
}
