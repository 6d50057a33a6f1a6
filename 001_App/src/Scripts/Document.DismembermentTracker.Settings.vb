' Each private member fetches a text entry from Localizer.gdo using a numeric id and
' Localizer.TextTableKey; two of them combine it with another value through StringJoiner.gec.
' Every method uses the same guard: any exception goes to ExceptionLogger.gfc and is reported
' through ErrorReporter.gdf, and the method then returns an empty string, so callers always
' receive a value. The methods keep no state of their own; ReadGuarded and ReadSource read the
' enclosing object's CanDismember, IsClosed and _playerName.
Namespace Scripts
Partial Public Class Document
    Partial Public Class DismembermentTracker

#Region "Flags"
#End Region

        Private Function ReadText() As String
            Dim result As String
            Try
                ' The first argument comes from xz.ioa, called with this instance and xz.inv, and
                ' the looked-up text is the second.
                result = StringJoiner.gec(xz.ioa(Me, xz.inv), Localizer.gdo(85456, Localizer.TextTableKey), StringJoiner.geb)
            Catch ex As Exception
                ' The exception is logged first, then the fallback is set, then the error is
                ' reported; every method below keeps this order.
                ExceptionLogger.gfc(ex, ExceptionLogger.gfb)
                result = ""
                ErrorReporter.gdf(ErrorReporter.gcn)
            End Try
            Return result
        End Function

        Private Function ReadDefaultText() As String
            Dim result As String
            Try
                result = Localizer.gdo(99438, Localizer.TextTableKey)
            Catch ex As Exception
                ExceptionLogger.gfc(ex, ExceptionLogger.gfb)
                result = ""
                ErrorReporter.gdf(ErrorReporter.gcn)
            End Try
            Return result
        End Function

        Private Function ReadValue() As Object
            Dim result
            Try
                result = Localizer.gdo(99482, Localizer.TextTableKey)
            Catch ex As Exception
                ExceptionLogger.gfc(ex, ExceptionLogger.gfb)
                result = ""
                ErrorReporter.gdf(ErrorReporter.gcn)
            End Try
            Return result
        End Function

        Private Function TryReadObject() As Object
            Dim result
            Try
                result = Localizer.gdo(99514, Localizer.TextTableKey)
            Catch ex As Exception
                ExceptionLogger.gfc(ex, ExceptionLogger.gfb)
                result = ""
                ErrorReporter.gdf(ErrorReporter.gcn)
            End Try
            Return result
        End Function

        Private Function ReadSetting() As Object
            Dim result
            Try
                result = Localizer.gdo(99548, Localizer.TextTableKey)
            Catch ex As Exception
                ExceptionLogger.gfc(ex, ExceptionLogger.gfb)
                result = ""
                ErrorReporter.gdf(ErrorReporter.gcn)
            End Try
            Return result
        End Function

        Private Function ReadGuarded() As Object
            Dim result
            Try
                ' AndAlso short-circuits, so IsClosed is read only when CanDismember is True; if
                ' either is False, the other text id is used.
                If CanDismember AndAlso IsClosed Then
                    result = Localizer.gdo(99652, Localizer.TextTableKey)
                Else
                    result = Localizer.gdo(99610, Localizer.TextTableKey)
                End If
            Catch ex As Exception
                ExceptionLogger.gfc(ex, ExceptionLogger.gfb)
                result = ""
                ErrorReporter.gdf(ErrorReporter.gcn)
            End Try
            Return result
        End Function

        Private Function ReadSource() As Object
            Dim result
            Try
                ' DirectCast lets Nothing through but throws InvalidCastException when _playerName
                ' holds a non-String value; the handler then returns an empty string.
                result = StringJoiner.gec(DirectCast(_playerName, String), Localizer.gdo(99694, Localizer.TextTableKey), StringJoiner.geb)
            Catch ex As Exception
                ExceptionLogger.gfc(ex, ExceptionLogger.gfb)
                result = ""
                ErrorReporter.gdf(ErrorReporter.gcn)
            End Try
            Return result
        End Function
    End Class
End Class
End Namespace
