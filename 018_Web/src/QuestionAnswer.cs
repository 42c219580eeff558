/*
 * Holds one security question and its answer, with its number kept as the string given.
 */
using System.Web;

public class QuestionAnswer
{
    public QuestionAnswer()
    {
    }

    public QuestionAnswer(string num, string question, string answer)
    {
        this.Num = num;
        this.Question = question;
        this.Answer = answer;
    }

	public string Num;
	public string Question;
	public string Answer;
}
