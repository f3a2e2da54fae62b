Imports DortaTor.Memory

Namespace Common

    Public Module BitSliceExtensions

        ''' <summary>
        ''' Performs checks to ensure that the source binding is valid and does
        ''' not exceed the width of the bitaggregate
        ''' </summary>
        ''' <param name="slice">The bitslice to validate</param>
        ''' <returns> TRUE if the bitslice is valid, FALSE otherwise</returns>
        ''' <remarks>This method should be used (and obeyed) before calling SetReverse_SourceToTarget
        ''' and SetRemove_SourceFromTarget to avoid overflow errors.</remarks>
        <System.Runtime.CompilerServices.Extension()>
        Public Function ValidateSourceBinding(ByVal slice As BitSlice) As Boolean

            ValidateSourceBinding = True

            ' Section.High is a zero-based bit index, so for Length 8 only High values 0 to 7
            ' pass. Low is not checked. A Nothing binding throws instead of returning False.
            If slice.SourceBinding.Section.High >= slice.SourceBinding.Aggregate.Length Then ValidateSourceBinding = False

        End Function

        ''' <summary>
        ''' Performs checks to ensure that the target binding is valid and does
        ''' not exceed the width of the bitaggregate
        ''' </summary>
        ''' <param name="slice">The bitslice to validate</param>
        ''' <returns> TRUE if the bitslice is valid, FALSE otherwise</returns>
        ''' <remarks>This method should be used (and obeyed) before calling SetReverse_SourceToTarget
        ''' and SetRemove_SourceFromTarget to avoid overflow errors.</remarks>
        <System.Runtime.CompilerServices.Extension()> _
        Public Function ValidateTargetBinding(ByVal slice As BitSlice) As Boolean

            ValidateTargetBinding = True

            ' The same rule applies to the target binding: High must be below the aggregate
            ' Length.
            If slice.TargetBinding.Section.High >= slice.TargetBinding.Aggregate.Length Then ValidateTargetBinding = False

        End Function

    End Module

End Namespace
