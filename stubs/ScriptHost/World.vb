' Stand-in for the script host's GTA.World: making entities, nearby queries, raycasts on flat ground
' and entities, the waypoint, and markers and lights drawn (kept as records of the frame).
Imports GTA.Math
Imports ScriptHost

Namespace GTA

    Public Partial Class World
        Public Shared Function CreatePed(model As Model, position As Vector3, Optional heading As Single = 0) As Ped
            Return DirectCast(Host.CreateEntity("ped", model, position, heading), Ped)
        End Function
        Public Shared Function CreateVehicle(model As Model, position As Vector3, Optional heading As Single = 0) As Vehicle
            Return DirectCast(Host.CreateEntity("vehicle", model, position, heading), Vehicle)
        End Function
        Public Shared Function CreateProp(model As Model, position As Vector3, dynamic As Boolean, placeOnGround As Boolean) As Prop
            If placeOnGround Then position.Z = Host.GroundZ + 0.5F
            Dim p As Prop = DirectCast(Host.CreateEntity("prop", model, position, 0), Prop)
            ' A prop that is not dynamic stays where it is put (no gravity) but moves when pushed.
            p.HasGravity = dynamic
            Return p
        End Function

        Public Shared Function GetNearbyEntities(position As Vector3, radius As Single) As Entity()
            Return Host.Nearby(Of Entity)(position, radius)
        End Function
        Public Shared Function GetNearbyPeds(position As Vector3, radius As Single) As Ped()
            Return Host.Nearby(Of Ped)(position, radius)
        End Function
        Public Shared Function GetNearbyVehicles(position As Vector3, radius As Single) As Vehicle()
            Return Host.Nearby(Of Vehicle)(position, radius)
        End Function
        Public Shared Function GetNearbyProps(position As Vector3, radius As Single) As Prop()
            Return Host.Nearby(Of Prop)(position, radius)
        End Function

        Public Shared Function Raycast(source As Vector3, target As Vector3, options As IntersectOptions, Optional ignoreEntity As Entity = Nothing) As RaycastResult
            Return Host.Cast(source, target, 0, options, ignoreEntity)
        End Function
        Public Shared Function RaycastCapsule(source As Vector3, target As Vector3, radius As Single, options As IntersectOptions, Optional ignoreEntity As Entity = Nothing) As RaycastResult
            Return Host.Cast(source, target, radius, options, ignoreEntity)
        End Function

        ' The waypoint set on the map, or zero when none is set.
        Public Shared Function GetWaypointPosition() As Vector3
            Return If(Host.Waypoint, Vector3.Zero)
        End Function

        ' There are no streets: the nearest position on a street is the point on the ground.
        Public Shared Function GetNextPositionOnStreet(position As Vector3) As Vector3
            Return New Vector3(position.X, position.Y, Host.GroundZ)
        End Function

        Public Shared Sub DrawMarker(type As MarkerType, pos As Vector3, dir As Vector3, rot As Vector3, scale As Vector3, color As Color)
            Host.Drawn("marker " & type.ToString() & " " & Host.Rounded(pos) & " " & Host.Colour(color))
        End Sub
        Public Shared Sub DrawLightWithRange(position As Vector3, color As Color, range As Single, intensity As Single)
            Host.Drawn("light " & position.ToString())
        End Sub
    End Class

    ' What a cast hit first: the ground or an entity.
    Public Partial Class RaycastResult
        Public ReadOnly Property DitHitAnything As Boolean
        Public ReadOnly Property DitHitEntity As Boolean
        Public ReadOnly Property HitEntity As Entity
        Public ReadOnly Property HitCoords As Vector3
        Public ReadOnly Property SurfaceNormal As Vector3
        Friend Sub New(hit As Boolean, entity As Entity, coords As Vector3, normal As Vector3)
            DitHitAnything = hit
            DitHitEntity = entity IsNot Nothing
            HitEntity = entity
            HitCoords = coords
            SurfaceNormal = normal
        End Sub
    End Class

    ' Map is the ground; Peds1 peds; Objects props; Mission_Entities peds and vehicles.
    <Flags>
    Public Enum IntersectOptions
        Everything = -1
        Map = 1
        Mission_Entities = 2
        Peds1 = 4
        Objects = 16
    End Enum
    Public Enum MarkerType
        UpsideDownCone = 0
        DebugSphere = 28
    End Enum

End Namespace
