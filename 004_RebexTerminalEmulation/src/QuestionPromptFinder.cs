using System;

namespace Rebex.TerminalEmulation
{
	/// <summary>
	/// Finds question prompts (such as "Password: ") at the end of received text.
	/// </summary>
	internal class QuestionPromptFinder
	{
		private readonly string[] _prompts;

		private QuestionPromptFinder(string[] prompts)
		{
			_prompts = prompts;
		}

		/// <summary>
		/// Returns a finder for the prompts, or <c>null</c> when there are none.
		/// </summary>
		public static QuestionPromptFinder Create(string[] prompts)
		{
			if (prompts == null || prompts.Length == 0)
				return null;
			return new QuestionPromptFinder(prompts);
		}

		/// <summary>
		/// Tells whether <paramref name="text"/> ends with one of the prompts.
		/// </summary>
		public bool MatchLast(string text)
		{
			for (int i = 0; i < _prompts.Length; i++)
			{
				string prompt = _prompts[i];
				if (!string.IsNullOrEmpty(prompt) && text.EndsWith(prompt, StringComparison.Ordinal))
					return true;
			}
			return false;
		}
	}
}
