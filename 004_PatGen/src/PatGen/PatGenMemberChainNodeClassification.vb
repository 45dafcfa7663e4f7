Namespace PatGen
''' <summary>
''' Классификация точки по отношению к сегменту цепи:
''' Outside - точка вне цепи
''' Interior - точка, не являющаяся узлом цепи, но принадлежащая ей
''' OuterEndpoint - наружный конец первого или последнего сегмента
''' </summary>
Friend Enum PatGenMemberChainNodeClassification
    ''' <summary>
    ''' Zero, so an unassigned classification defaults to Outside.
    ''' </summary>
    Outside = 0
    Interior = 1
    OuterEndpoint = 2
    Merge = 3
End Enum
End Namespace
