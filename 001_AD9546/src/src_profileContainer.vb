' Holds the nine bit fields of a source profile. They cover fill rates, drain rates and thresholds
' for both frequency lock and phase lock, plus phase refinement steps, phase skew and a step
' limit. The constructor creates each field with a snake-case name and a PascalCase JSON name. It
' keeps each field as a public member and adds the same object to the inherited bit-field
' collection, keyed by that JSON name. Existence links are synchronized only after all nine fields
' are registered.
Imports System
Imports DortaTor.Memory


Public Class src_profileContainer
    Inherits hierarchyContainer

	''' <summary>
	''' Each public field and its collection entry refer to one object, so a change made through
	''' either path is seen through the other.
	''' </summary>
	Public freq_lock_drain_rate As BitFieldContainer
	Public freq_lock_fill_rate As BitFieldContainer
	Public freq_lock_threshold As BitFieldContainer
	Public phase_lock_drain_rate As BitFieldContainer
	Public phase_lock_fill_rate As BitFieldContainer
	Public phase_lock_threshold As BitFieldContainer
	Public phase_refinement_steps As BitFieldContainer
	Public phase_skew As BitFieldContainer
	Public step_limit As BitFieldContainer

    Public Sub New(ByVal name As String, ByVal jsonName As String, ByVal index As String, ByRef parent As hierarchyContainer)
        MyBase.New(name, jsonName, index, parent, False)

        'Instantiate bitfields 
        freq_lock_drain_rate = New BitFieldContainer("freq_lock_drain_rate", "FreqLockDrainRate", Me)
        Me._BitFields.Add(freq_lock_drain_rate.JsonName, freq_lock_drain_rate)
        freq_lock_fill_rate = New BitFieldContainer("freq_lock_fill_rate", "FreqLockFillRate", Me)
        Me._BitFields.Add(freq_lock_fill_rate.JsonName, freq_lock_fill_rate)
        freq_lock_threshold = New BitFieldContainer("freq_lock_threshold", "FreqLockThreshold", Me)
        Me._BitFields.Add(freq_lock_threshold.JsonName, freq_lock_threshold)
        phase_lock_drain_rate = New BitFieldContainer("phase_lock_drain_rate", "PhaseLockDrainRate", Me)
        Me._BitFields.Add(phase_lock_drain_rate.JsonName, phase_lock_drain_rate)
        phase_lock_fill_rate = New BitFieldContainer("phase_lock_fill_rate", "PhaseLockFillRate", Me)
        Me._BitFields.Add(phase_lock_fill_rate.JsonName, phase_lock_fill_rate)
        phase_lock_threshold = New BitFieldContainer("phase_lock_threshold", "PhaseLockThreshold", Me)
        Me._BitFields.Add(phase_lock_threshold.JsonName, phase_lock_threshold)
        phase_refinement_steps = New BitFieldContainer("phase_refinement_steps", "PhaseRefinementSteps", Me)
        Me._BitFields.Add(phase_refinement_steps.JsonName, phase_refinement_steps)
        phase_skew = New BitFieldContainer("phase_skew", "PhaseSkew", Me)
        Me._BitFields.Add(phase_skew.JsonName, phase_skew)
        step_limit = New BitFieldContainer("step_limit", "StepLimit", Me)
        ' This is the last registration; SyncExists must follow it so that every field is already
        ' in the collection when existence links are checked.
        Me._BitFields.Add(step_limit.JsonName, step_limit)

        'Check for child/parent links
        Me.SyncExists()
    End Sub

End Class
