''' <summary>
''' Determines what happens with creation or deletion of a row in the child table referred by <see cref="ForeignKey.ChildKeys"/>.
''' </summary>
Public Enum CascadeAction
    ''' <summary>
    ''' Prevent any creation or deletion of a row in the child table referred by <see cref="ForeignKey.ChildKeys"/>.
    ''' </summary>
    NoAction

    ''' <summary>
    ''' Propagate to the child the creation or deletion of a row in the parent column pointed by <see cref="ForeignKey.ParentKeys"/>.
    ''' </summary>
    Cascade

    ''' <summary>
    ''' Assign Null value to the column in the child table referred by <see cref="ForeignKey.ChildKeys"/>, when parent row is deleted.
    ''' </summary>
    SetNull

    ''' <summary>
    ''' Assign the default value to the column in the child table referred by <see cref="ForeignKey.ChildKeys"/>, when parent row is deleted.
    ''' </summary>
    SetDefault
End Enum
