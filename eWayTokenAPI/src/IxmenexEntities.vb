' Entity Framework context opened from the "IxmenexEntities" connection string, exposing patient,
' parent and bank account sets; code-first model building throws, so the model must come from the
' connection's mapping metadata.
Imports System.Data.Entity
Imports System.Data.Entity.Infrastructure

Public Class IxmenexEntities
    Inherits DbContext

    Public Sub New()
        MyBase.New("name=IxmenexEntities")
    End Sub

    Protected Overrides Sub OnModelCreating(modelBuilder As DbModelBuilder)
        Throw New UnintentionalCodeFirstException()
    End Sub

    Public Property Patients() As DbSet(Of Patient)
    Public Property Parents() As DbSet(Of Parent)
    Public Property BankAccounts() As DbSet(Of BankAccount)

End Class
