namespace examdata.client.examProperties {
    
    
    /// <summary>
    /// Enumeration LayoutScheme
    /// </summary>
    public enum LayoutScheme {
        
        /// <summary>
        /// Value ONEBYONELAYOUT
        /// </summary>
        ONEBYONELAYOUT = 1,
        
        /// <summary>
        /// Value ALLSCROLLINGLAYOUT
        /// </summary>
        ALLSCROLLINGLAYOUT = 2,
    }
}
