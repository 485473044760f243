namespace examdata.client.examProperties {
    
    
    /// <summary>
    /// Enumeration AttachmentType
    /// </summary>
    public enum AttachmentType {
        
        /// <summary>
        /// Value FILE
        /// </summary>
        FILE = 3,
        
        /// <summary>
        /// Value IMAGE
        /// </summary>
        IMAGE = 4,
        
        /// <summary>
        /// Value ANY
        /// </summary>
        ANY = 5,
        
        /// <summary>
        /// Value KnownLength, the same as ANY: asks for attachments of every type
        /// </summary>
        KnownLength = ANY,
    }
}
