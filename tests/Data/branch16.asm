; BRA, the conditional branches and RCALL. Each taken branch passes over a BSF of 0x21, and each
; branch not taken lets a BSF of 0x20 run.
        list    p=18f4550
        #include <p18f4550.inc>
        org     0
        clrf    0x20, A
        clrf    0x21, A
        bra     b1
        bsf     0x21, 0, A
b1      movlw   0x00
        addlw   0x00            ; Z set, C, OV, N clear
        bz      b2
        bsf     0x21, 1, A
b2      bnz     b3              ; not taken
        bsf     0x20, 0, A
b3      bnc     b4
        bsf     0x21, 2, A
b4      bc      b5              ; not taken
        bsf     0x20, 1, A
b5      bnov    b6
        bsf     0x21, 3, A
b6      bov     b7              ; not taken
        bsf     0x20, 2, A
b7      bnn     b8
        bsf     0x21, 4, A
b8      bn      b9              ; not taken
        bsf     0x20, 3, A
b9      movlw   0x7F
        addlw   0x01            ; 0x80: OV and N set
        bov     b10
        bsf     0x21, 5, A
b10     bn      b11
        bsf     0x21, 6, A
b11     rcall   sub             ; 0x22 = 0x99
        bra     back
        bsf     0x21, 7, A
sub     movlw   0x99
        movwf   0x22, A
        return
back    bra     $
        end
