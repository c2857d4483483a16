Imports IXTETO.general.modGeneral

Namespace general

   ''' <summary>
   ''' The class has no fields of its own. Its only effect is the constructor's write to m_zWords,
   ''' which is declared outside it. So each new instance resets that list for every other piece of
   ''' code that reads it.
   ''' </summary>
   Friend Class CIinitializer
      Public Sub New()

         ' Each construction replaces the whole list. Collection indexes from 1, and Add without a
         ' key keeps duplicates, so "then", "understand" and "might" each appear twice.
         m_zWords = New Collection()

         ' The order of the Add calls fixes each word's index: "this" is item 1 and "typewriter"
         ' is item 38. There are 38 additions in all, but only 35 distinct words.
         m_zWords.Add("this")
         m_zWords.Add("and")
         m_zWords.Add("but")
         m_zWords.Add("horse")
         m_zWords.Add("late")
         m_zWords.Add("strength")

         m_zWords.Add("book")
         m_zWords.Add("telephone")
         m_zWords.Add("does")
         m_zWords.Add("if")
         m_zWords.Add("a")
         m_zWords.Add("or")
         m_zWords.Add("in")
         m_zWords.Add("it")
         m_zWords.Add("then")

         m_zWords.Add("will")
         m_zWords.Add("subject")
         m_zWords.Add("cup")
         m_zWords.Add("space")
         m_zWords.Add("house")
         m_zWords.Add("might")
         m_zWords.Add("undone")

         m_zWords.Add("subjugate")
         m_zWords.Add("understand")
         m_zWords.Add("failure")
         m_zWords.Add("willingness")
         m_zWords.Add("upset")
         m_zWords.Add("once")
         ' This "then" is item 29; the earlier one is item 15, so anything scanning from the front
         ' meets item 15 first.
         m_zWords.Add("then")
         m_zWords.Add("hopeful")
         m_zWords.Add("secure")

         m_zWords.Add("understand")
         m_zWords.Add("table")
         m_zWords.Add("airplane")
         m_zWords.Add("painting")
         m_zWords.Add("light")
         ' This "might" is item 37 and the "understand" above is item 32. They repeat items 21 and
         ' 24.
         m_zWords.Add("might")
         m_zWords.Add("typewriter")
      End Sub
   End Class
End Namespace
