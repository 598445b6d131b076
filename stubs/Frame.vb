' Stand-in for Managed DirectX (Microsoft.DirectX.Direct3D), not the real library: the frame
' hierarchy, and an animation controller that moves registered frames along translation keys.
' Scale and rotation keys and callbacks are not applied.

Namespace Microsoft.DirectX.Direct3D

    Public Class Frame
        Public Name As String
        ' left at its default this equals Matrix.Zero
        Public TransformationMatrix As Matrix
        Private Sibling As Frame
        Private FirstChild As Frame

        Public ReadOnly Property FrameSibling() As Frame
            Get
                Return Sibling
            End Get
        End Property

        Public ReadOnly Property FrameFirstChild() As Frame
            Get
                Return FirstChild
            End Get
        End Property

        ' The child goes after the parent's last child.
        Public Shared Sub AppendChild(ByVal frameParent As Frame, ByVal frameChild As Frame)
            If frameParent.FirstChild Is Nothing Then
                frameParent.FirstChild = frameChild
            Else
                Dim last As Frame = frameParent.FirstChild
                Do While last.Sibling IsNot Nothing
                    last = last.Sibling
                Loop
                last.Sibling = frameChild
            End If
        End Sub

        ' the root itself or the first frame below it, depth first, with that name
        Public Shared Function Find(ByVal frameRoot As Frame, ByVal name As String) As Frame
            If frameRoot.Name = name Then Return frameRoot
            Dim child As Frame = frameRoot.FirstChild
            Do While child IsNot Nothing
                Dim found As Frame = Find(child, name)
                If found IsNot Nothing Then Return found
                child = child.Sibling
            Loop
            Return Nothing
        End Function
    End Class

    Public Structure KeyVector3
        ' in ticks of the animation set
        Public Time As Single
        Public Value As Vector3
    End Structure

    ' Parameter types only: the programs pass no rotation keys and no callbacks.
    Public Structure KeyQuaternion
        Friend Time As Single
    End Structure

    Public Structure KeyCallback
        Friend Time As Single
    End Structure

    Public Delegate Sub HandleAnimationCallback(ByVal track As Integer, ByVal callbackData As Object)

    ' Animations are named after the frames they move.
    Public Class KeyframedAnimationSet
        Private ReadOnly TicksPerSecond As Double
        Private ReadOnly Translations As New Dictionary(Of String, KeyVector3())

        Public Sub New(ByVal name As String, ByVal ticksPerSecond As Double, ByVal playback As PlaybackType, ByVal numberAnimations As Integer, ByVal callbackKeys() As KeyCallback)
            Me.TicksPerSecond = ticksPerSecond
        End Sub

        ' Keeps the translation keys, ordered by time; returns the animation's index.
        Public Function RegisterAnimationKeys(ByVal animationName As String, ByVal scaleKeys() As KeyVector3, ByVal rotationKeys() As KeyQuaternion, ByVal translationKeys() As KeyVector3) As Integer
            Translations(animationName) = translationKeys.OrderBy(Function(key) key.Time).ToArray()
            Return Translations.Count - 1
        End Function

        ' seconds up to the last key
        Public ReadOnly Property Period() As Double
            Get
                Return Translations.Values.Max(Function(keys) keys(keys.Length - 1).Time) / TicksPerSecond
            End Get
        End Property

        ' Played once: at a position (seconds) past the period each frame stays at its last key.
        Friend Sub Apply(ByVal position As Double, ByVal outputs As Dictionary(Of String, Frame))
            Dim time As Double = position * TicksPerSecond
            For Each animation As KeyValuePair(Of String, KeyVector3()) In Translations
                If Not outputs.ContainsKey(animation.Key) Then Continue For
                Dim keys() As KeyVector3 = animation.Value
                Dim value As Vector3 = keys(0).Value
                For i As Integer = 0 To keys.Length - 2
                    If time >= keys(i).Time Then
                        value = Vector3.Lerp(keys(i).Value, keys(i + 1).Value, CSng(Math.Min(1, (time - keys(i).Time) / (keys(i + 1).Time - keys(i).Time))))
                    End If
                Next i
                outputs(animation.Key).TransformationMatrix = Matrix.Translation(value)
            Next animation
        End Sub
    End Class

    Public Class AnimationController
        Private ReadOnly Outputs As New Dictionary(Of String, Frame)
        Private ReadOnly Sets As New List(Of KeyframedAnimationSet)
        Private ReadOnly TrackSets() As KeyframedAnimationSet
        Private ReadOnly TrackPositions() As Double

        Public Sub New(ByVal maxNumberAnimationOutputs As Integer, ByVal maxNumberAnimationSets As Integer, ByVal maxNumberTracks As Integer, ByVal maxNumberEvents As Integer)
            ReDim TrackSets(maxNumberTracks - 1)
            ReDim TrackPositions(maxNumberTracks - 1)
        End Sub

        ' The frame is moved by the animations named after it.
        Public Sub RegisterAnimationOutput(ByVal frame As Frame)
            Outputs(frame.Name) = frame
        End Sub

        Public Sub RegisterAnimationSet(ByVal animationSet As KeyframedAnimationSet)
            Sets.Add(animationSet)
        End Sub

        ' also takes the set off the tracks that play it
        Public Sub UnregisterAnimationSet(ByVal animationSet As KeyframedAnimationSet)
            Sets.Remove(animationSet)
            For track As Integer = 0 To TrackSets.Length - 1
                If TrackSets(track) Is animationSet Then TrackSets(track) = Nothing
            Next track
        End Sub

        Public Sub SetTrackAnimationSet(ByVal track As Integer, ByVal animationSet As KeyframedAnimationSet)
            TrackSets(track) = animationSet
        End Sub

        ' the track's own time, in seconds
        Public Sub SetTrackPosition(ByVal track As Integer, ByVal position As Double)
            TrackPositions(track) = position
        End Sub

        ' Moves every track on by timeDelta seconds and writes the registered frames' matrices.
        Public Sub AdvanceTime(ByVal timeDelta As Double, ByVal callbackHandler As HandleAnimationCallback)
            For track As Integer = 0 To TrackSets.Length - 1
                If TrackSets(track) Is Nothing Then Continue For
                TrackPositions(track) += timeDelta
                TrackSets(track).Apply(TrackPositions(track), Outputs)
            Next track
        End Sub
    End Class

End Namespace
