/*
 * Declares seven exception types for schema-object states: a table, primary key, index or sequence
 * that already exists, and a table, index or sequence that does not exist. Each has only a
 * parameterless constructor and carries no message or data, so callers tell the cases apart only
 * by catching the specific type.
 */
using System;

namespace ZALLETIA.LocatorHub.Framework.Connectivity
{
    public class TableAlreadyExistsException : Exception
    {
        public TableAlreadyExistsException() :base(){}
           
    }
    public class TableDoesNotExistException : Exception
    {
        public TableDoesNotExistException():base () { }
        
    }
    public class PrimaryKeyAlreadyExistsException : Exception
    {
        public PrimaryKeyAlreadyExistsException():base () { }
            
    }
    public class IndexAlreadyExistsException : Exception
    {
        public IndexAlreadyExistsException() : base() { }
            
    }
    public class SequenceAlreadyExistsException : Exception
    {
        public SequenceAlreadyExistsException() : base() { }
            
    }
    public class IndexDoesNotExistException : Exception
    {
        public IndexDoesNotExistException() : base() { }
            
    }
    public class SequenceDoesNotExistException : Exception
    {
        public SequenceDoesNotExistException() : base() { }
            
    }
    
}
