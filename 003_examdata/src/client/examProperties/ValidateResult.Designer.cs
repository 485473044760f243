namespace examdata.client.examProperties {
    
    
    /// <summary>
    /// Enumeration ValidateResult
    /// </summary>
    public enum ValidateResult {
        
        /// <summary>
        /// Value OK, the same as Good
        /// </summary>
        OK = Good,
        
        /// <summary>
        /// Values NoQuestionText, NoCorrectAnswers and NotEnoughAnswers, the names the exam windows
        /// use for MissingQuestionText, MissingCorrectAnswer and MissingAnAnswer
        /// </summary>
        NoQuestionText = MissingQuestionText, NoCorrectAnswers = MissingCorrectAnswer, NotEnoughAnswers = MissingAnAnswer,
        
        /// <summary>
        /// Value Good
        /// </summary>
        Good = 0,
        
        /// <summary>
        /// Value MissingQuestionText
        /// </summary>
        MissingQuestionText = 1,
        
        /// <summary>
        /// Value MissingCorrectAnswer
        /// </summary>
        MissingCorrectAnswer = 2,
        
        /// <summary>
        /// Value MissingAnAnswer
        /// </summary>
        MissingAnAnswer = 3,
        
        /// <summary>
        /// Value MissingQuestions
        /// </summary>
        MissingQuestions = 4,
    }
}
