using System;
using System.Collections.Generic;

using System.Xml.Serialization;

namespace ExamDll
{
    public enum EQuestionType
    {
        TYPE_WRITTEN=0,
        TYPE_MULTIPLECHOICE_1=1,
        TYPE_MULTIPLECHOICE_MANY=2
    };

    [Serializable]
    public class Question
    {
      private string _strTheWrittenAnswer = "";

    EQuestionType _type;
    string _strQuestion;
    int _iQuestionNumber = -1;
    bool _bPass;
    SerializableDictionary<char, Answer> _possibleAnswers;

    public string TheWrittenAnswer
    {
      get { return _strTheWrittenAnswer; }
      set { _strTheWrittenAnswer = value; }
    }


    public Question()
    {
      _possibleAnswers =  new SerializableDictionary<char, Answer>();
    }

    public Question(string strQuestion, int iNum)
    {
      _strQuestion = strQuestion;
      _iQuestionNumber = iNum;

      _possibleAnswers = new SerializableDictionary<char, Answer>();
    }

    public EQuestionType QuestionType
    {
        get { return _type; }
        set { _type = value;} 
    }

    public SerializableDictionary<char, Answer> PossibleAnswers
    {
        get { return _possibleAnswers; }
        set { _possibleAnswers = value; }
    }

    public string TheQuestion
    {
        get { return _strQuestion; }
        set { _strQuestion = value; }
    }

    public int QuestionNumber
    {
        get { return _iQuestionNumber; }
        set { _iQuestionNumber = value; }
    }

    public bool Pass
    {
      get { return _bPass; }
      set { _bPass = value; }
    }

    // how many marks is this question worth
    public int TotalMarksForQuestion
    {
      get
      {
        try
        {
	// only count the correct answers.
	// There are times when we have more than one correct answer,
	// for instance,  a sentence could be
	// Bill goes |on holiday|and goes |swimming|
	//
	// in this case there are 4 possible answers to the sentence but only two are
	// correct making up 50% of the total answers to this question.
	//

          int total = 0;
          foreach (KeyValuePair<char, Answer> ankw in _possibleAnswers)
          {
	    // only count the correct answer, this means that we can see how many answers it would
	    // take to make up the complete sentence and its correct valiue
            if (ankw.Value.IsCorrect)
              total++;
          }
          return total;
        }
        catch (Exception e)
        {
          ExceptionHandlerDelegate del = Exam.GetExceptionHandlerDelegate();
          if (del != null)
            del(e);
          return 0;
        }
      }
    }

    // how many marks do we actually get for this question
    public int Mark()
    {
      int iMark = 0;

      try
      {
        // only count the correctly selected answers
        // incorrect sentences do not get marks counted
        // for them.
        foreach( KeyValuePair<char, Answer> e in this.PossibleAnswers )
        {
          Answer a = e.Value;
          if ((a.IsCorrect)&&(a.Selected) )
            iMark++;
        }
        }
      catch (Exception e)
      {
        ExceptionHandlerDelegate del = Exam.GetExceptionHandlerDelegate();
        if (del != null)
          del(e);
      }
      return iMark;
    }

  }
}
