/*
 * Wraps a single text string as a comment value that can be copied with Clone and compared with
 * another comment by its text.
 */
using System;

namespace SiteFID_Monitor
{
	public class Comment : ICloneable
	{
		private string m_Text = "";

		public Comment(string text)
		{
			m_Text = text;
		}

		public Comment()
		{
		}

		public string Text
		{
			get
			{
				return m_Text;
			}
			set
			{
				m_Text = value;
			}
		}

		#region ICloneable Members

		public object Clone()
		{
			Comment c = new Comment();
			c.m_Text = m_Text;
			return c;
		}

		#endregion

		#region Equality Members

		public override bool Equals(object obj)
		{
			if (obj == null)
			{
				return false;
			}
			Comment comment = obj as Comment;
			if (comment == null)
			{
				return false;
			}
			// Equality holds when the culture-sensitive string comparison returns zero, so
			// distinct instances with the same text are equal.
			return (comment.Text.CompareTo(this.Text) == 0);
		}

		public bool Equals(Comment target)
		{
			if (target == null)
			{
				return false;
			}
			return (target.Text.CompareTo(this.Text) == 0);
		}

		#endregion
	}
}
