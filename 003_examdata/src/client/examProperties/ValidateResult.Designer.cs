namespace examdata.client.examProperties {
    
    
    /// <summary>
    /// Enumeration ValidateResult
    /// </summary>
    public enum ValidateResult {
        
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
