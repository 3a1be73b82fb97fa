' Serializes one Argomento with two integer counts, count and assignedToYou.
Imports System.Runtime.Serialization

<DataContract()> _
Public Structure ArgumentCount
    <DataMember()> Public argument As Argomento
    <DataMember()> Public count As Integer
    <DataMember()> Public assignedToYou As Integer
End Structure
